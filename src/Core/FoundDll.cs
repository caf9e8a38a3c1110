namespace ModManager.Core;

/// <summary>
/// A dll the scan found, with its SHA-256 hash and the plugin ids read out of it.
/// </summary>
public sealed record FoundDll(string Path, string Sha256, IReadOnlyList<string> Guids);
