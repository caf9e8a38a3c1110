/*
 * Immutable records hold a mod's listing details, its downloadable files and the result of a
 * newest-version check.
 */
using System.Collections.Generic;

namespace ModManager.Core;

public sealed record NexusMod(int ModId, string Name, string Version, string UpdatedAt, string Uploader)
{
    public string Summary { get; init; } = "";
    /// <summary>
    /// Has no initializer, so it stays null unless set, unlike Summary.
    /// </summary>
    public string Thumbnail { get; init; }
    public int Endorsements { get; init; }
    public int Downloads { get; init; }
}
public sealed record NexusFile(int FileId, string Version, string Category, string Uri);
public sealed record NexusFiles(string UpdatedAt, IReadOnlyList<NexusFile> Files);
/// <summary>
/// IsNewer is passed in by the caller; nothing here compares versions.
/// </summary>
public sealed record NexusNewest(int ModId, string Name, string Version, bool IsNewer);
