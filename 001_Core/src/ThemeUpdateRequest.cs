/*
 * Request record carrying an optional color map for a theme update.
 */
using System.Collections.Generic;

internal sealed record ThemeUpdateRequest(Dictionary<string, string>? Colors);
