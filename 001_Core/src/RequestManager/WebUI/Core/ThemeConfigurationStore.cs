/*
 * Keeps per-theme CSS color overrides in a JSON file and turns them into CSS text. Every public
 * read or write takes one semaphore, reads the file fresh, and filters it against a theme-name
 * allowlist, a color-variable allowlist and a six-digit hex pattern. Each result is returned as a
 * new case-insensitive copy. Updates replace a theme's whole color set, and resets delete the
 * theme's entry. Both write to a temporary file that is then moved over the target, and the static
 * ToCss re-filters whatever it is given before emitting one selector block per theme.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;

namespace RequestManager.WebUI.Core;

public sealed class ThemeConfigurationStore
{
    /// <summary>
    /// Custom property names accepted by UpdateAsync, kept by ReadUnsafeAsync and emitted by ToCss;
    /// matching ignores case, so "--Color-Text" passes.
    /// </summary>
    private static readonly HashSet<string> AllowedColorVariables = new(
        [
            "--color-accent",
            "--color-accent-dark",
            "--color-background",
            "--color-border",
            "--color-error",
            "--color-primary",
            "--color-primary-hover",
            "--color-success",
            "--color-surface",
            "--color-surface-muted",
            "--color-text",
            "--color-text-muted",
            "--color-warning"
        ],
        StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Theme names that may be stored or rendered; ValidateThemeName rejects any other name, and
    /// reads and ToCss skip them.
    /// </summary>
    private static readonly HashSet<string> AllowedThemes = new(
        [
            "cool-breeze",
            "your-theme",
            "dark",
            "forest",
            "light",
            "ai-signal",
            "sunny-day"
        ],
        StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Exactly '#' followed by six hex digits, e.g. "#1a2B3c"; short or alpha forms such as "#fff"
    /// or "#11223344" fail.
    /// </summary>
    private static readonly Regex HexColorPattern = new("^#[0-9a-fA-F]{6}$", RegexOptions.Compiled | RegexOptions.CultureInvariant);
    /// <summary>
    /// Web defaults with indented output, shared by reading and writing so both sides agree on the
    /// file format.
    /// </summary>
    private static readonly JsonSerializerOptions SerializerOptions = new(JsonSerializerDefaults.Web)
    {
        WriteIndented = true
    };

    private readonly string _filePath;
    /// <summary>
    /// One-slot gate around every read-modify-write of the file; the Unsafe helpers assume the
    /// caller already holds it.
    /// </summary>
    private readonly SemaphoreSlim _fileLock = new(1, 1);

    public ThemeConfigurationStore(IConfiguration configuration, IWebHostEnvironment environment)
    {
        string? configuredPath = configuration["ThemeConfiguration:FilePath"];
        // Blank setting gives ContentRoot/App_Data/themes.json, a rooted path is used as is, and a
        // relative one is resolved against ContentRoot, e.g. "data/t.json" under "/app" becomes
        // "/app/data/t.json".
        _filePath = string.IsNullOrWhiteSpace(configuredPath)
            ? Path.Combine(environment.ContentRootPath, "App_Data", "themes.json")
            : Path.IsPathRooted(configuredPath)
                ? configuredPath
                : Path.GetFullPath(Path.Combine(environment.ContentRootPath, configuredPath));
    }

    public async Task<IReadOnlyDictionary<string, IReadOnlyDictionary<string, string>>> GetAsync(CancellationToken cancellationToken)
    {
        // Reads also take the lock, so they never overlap a write made through this instance.
        await _fileLock.WaitAsync(cancellationToken);
        try
        {
            var themes = await ReadUnsafeAsync(cancellationToken);
            return Copy(themes);
        }
        finally
        {
            _fileLock.Release();
        }
    }

    public async Task<IReadOnlyDictionary<string, IReadOnlyDictionary<string, string>>> ResetAsync(string themeName, CancellationToken cancellationToken)
    {
        // Runs before the lock, so an unknown theme name throws without touching the file.
        ValidateThemeName(themeName);

        await _fileLock.WaitAsync(cancellationToken);
        try
        {
            var themes = await ReadUnsafeAsync(cancellationToken);
            // Removing a theme that is not stored changes nothing, but the file is still
            // rewritten.
            themes.Remove(themeName);
            await WriteUnsafeAsync(themes, cancellationToken);
            return Copy(themes);
        }
        finally
        {
            _fileLock.Release();
        }
    }

    public async Task<IReadOnlyDictionary<string, IReadOnlyDictionary<string, string>>> UpdateAsync(
        string themeName,
        IReadOnlyDictionary<string, string> colors,
        CancellationToken cancellationToken)
    {
        ValidateThemeName(themeName);
        if (colors == null || colors.Count == 0)
        {
            throw new ArgumentException("At least one theme color is required.", nameof(colors));
        }

        var validatedColors = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var color in colors)
        {
            if (!AllowedColorVariables.Contains(color.Key))
            {
                throw new ArgumentException($"Unsupported theme color: {color.Key}", nameof(colors));
            }

            // Surrounding whitespace is trimmed before matching, so " #abcdef " is accepted.
            string? value = color.Value?.Trim();
            if (value == null || !HexColorPattern.IsMatch(value))
            {
                throw new ArgumentException($"Invalid hexadecimal color for {color.Key}.", nameof(colors));
            }

            // Keys and values are lowercased, so "--Color-Text": "#ABCDEF" is stored as
            // "--color-text": "#abcdef"; a later key differing only in case overwrites the earlier
            // one.
            validatedColors[color.Key.ToLowerInvariant()] = value.ToLowerInvariant();
        }

        await _fileLock.WaitAsync(cancellationToken);
        try
        {
            var themes = await ReadUnsafeAsync(cancellationToken);
            // Replaces the theme's whole color set rather than merging, so stored colors missing
            // from this request are dropped.
            themes[themeName.ToLowerInvariant()] = validatedColors;
            await WriteUnsafeAsync(themes, cancellationToken);
            return Copy(themes);
        }
        finally
        {
            _fileLock.Release();
        }
    }

    /// <summary>
    /// Re-checks theme names, variable names and hex values, so only allowlisted entries reach the
    /// CSS; e.g. dark with --color-text #ffffff gives html[data-theme="dark"] { --color-text:
    /// #ffffff; }, and a theme with no valid colors still gets an empty block.
    /// </summary>
    public static string ToCss(IReadOnlyDictionary<string, IReadOnlyDictionary<string, string>> themes)
    {
        var builder = new StringBuilder();
        // Sorting themes and colors by key makes the output the same for the same data, whatever
        // order the dictionaries hold.
        foreach (var theme in themes.OrderBy(item => item.Key, StringComparer.OrdinalIgnoreCase))
        {
            if (!AllowedThemes.Contains(theme.Key))
            {
                continue;
            }

            builder.Append("html[data-theme=\"").Append(theme.Key).AppendLine("\"] {");
            foreach (var color in theme.Value.OrderBy(item => item.Key, StringComparer.OrdinalIgnoreCase))
            {
                if (!AllowedColorVariables.Contains(color.Key) || !HexColorPattern.IsMatch(color.Value))
                {
                    continue;
                }

                builder.Append("    ").Append(color.Key).Append(": ").Append(color.Value).AppendLine(";");
            }
            builder.AppendLine("}");
        }

        return builder.ToString();
    }

    /// <summary>
    /// Builds new outer and inner dictionaries, both ignoring case, so callers get no reference to
    /// the working set that was read or written.
    /// </summary>
    private static IReadOnlyDictionary<string, IReadOnlyDictionary<string, string>> Copy(Dictionary<string, Dictionary<string, string>> themes)
        => themes.ToDictionary(
            item => item.Key,
            item => (IReadOnlyDictionary<string, string>)new Dictionary<string, string>(item.Value, StringComparer.OrdinalIgnoreCase),
            StringComparer.OrdinalIgnoreCase);

    private async Task<Dictionary<string, Dictionary<string, string>>> ReadUnsafeAsync(CancellationToken cancellationToken)
    {
        // With no file yet, the result is empty, so the first update creates the file.
        if (!File.Exists(_filePath))
        {
            return new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
        }

        await using var stream = File.OpenRead(_filePath);
        var stored = await JsonSerializer.DeserializeAsync<Dictionary<string, Dictionary<string, string>>>(
            stream,
            SerializerOptions,
            cancellationToken);

        var sanitized = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
        // A file holding JSON null yields null here and is treated as empty.
        foreach (var theme in stored ?? new Dictionary<string, Dictionary<string, string>>())
        {
            if (!AllowedThemes.Contains(theme.Key))
            {
                continue;
            }

            // Entries that fail either allowlist or the hex pattern are dropped without error, and
            // kept values are lowercased.
            var colors = theme.Value
                .Where(color => AllowedColorVariables.Contains(color.Key) && HexColorPattern.IsMatch(color.Value))
                .ToDictionary(
                    color => color.Key,
                    color => color.Value.ToLowerInvariant(),
                    StringComparer.OrdinalIgnoreCase);
            // A theme whose colors were all filtered out is left out, so the next write removes it
            // from the file.
            if (colors.Count > 0)
            {
                sanitized[theme.Key] = colors;
            }
        }

        return sanitized;
    }

    private static void ValidateThemeName(string themeName)
    {
        if (string.IsNullOrWhiteSpace(themeName) || !AllowedThemes.Contains(themeName))
        {
            throw new ArgumentException("Unsupported theme.", nameof(themeName));
        }
    }

    private async Task WriteUnsafeAsync(Dictionary<string, Dictionary<string, string>> themes, CancellationToken cancellationToken)
    {
        // Throws when the path has no directory part, such as a root path.
        var directory = Path.GetDirectoryName(_filePath)
            ?? throw new InvalidOperationException("The theme configuration directory is invalid.");
        // Creates App_Data or the configured folder on the first write.
        Directory.CreateDirectory(directory);

        // The JSON goes to a ".tmp" sibling first, so the target is replaced whole by the move and
        // a failed serialization leaves the previous file in place.
        string temporaryPath = _filePath + ".tmp";
        await using (var stream = File.Create(temporaryPath))
        {
            await JsonSerializer.SerializeAsync(stream, themes, SerializerOptions, cancellationToken);
            await stream.FlushAsync(cancellationToken);
        }

        File.Move(temporaryPath, _filePath, overwrite: true);
    }
}
