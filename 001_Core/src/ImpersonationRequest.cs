/// <summary>
/// Immutable record holding one optional user name, which may be null.
/// </summary>
internal sealed record ImpersonationRequest(string? UserName);
