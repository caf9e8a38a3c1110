/*
 * Maps mod releases to the game versions listed for them. For parses a release string and gathers
 * the versions of every entry equal to that release.
 */
namespace ModManager.Core;

/// <summary>
/// A mod's list of game versions, grouped by the mod release they belong to.
/// </summary>
public sealed class GameVersionList
{
    private readonly IReadOnlyList<(ReleaseVersion Release, IReadOnlyList<string> Versions)> _entries;

    public GameVersionList(IReadOnlyList<(ReleaseVersion Release, IReadOnlyList<string> Versions)> entries) => _entries = entries;

    /// <summary>The versions listed for <paramref name="modVersion"/>, keeping the list's own order.</summary>
    public IReadOnlyList<string> For(string modVersion)
    {
        // When Parse yields null, the result is an empty list rather than an error.
        var version = ReleaseVersion.Parse(modVersion);
        // Entries match through CompareTo, not through text. Several entries for one release are
        // merged, with repeats removed and the first occurrence kept.
        return version is null ? Array.Empty<string>()
            : _entries.Where(entry => entry.Release.CompareTo(version) == 0).SelectMany(entry => entry.Versions).Distinct().ToList();
    }

    public static readonly GameVersionList Empty = new(Array.Empty<(ReleaseVersion, IReadOnlyList<string>)>());
}

/// <summary>
/// The result of reading a game version list: the list, and the entries that were ignored.
/// </summary>
public sealed record GameVersionListRead(GameVersionList List, IReadOnlyList<string> Ignored);
