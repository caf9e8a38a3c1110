/*
 * A ModIndex is built once from parsed ruleset data and afterwards only read: the constructor
 * keeps the lists as given and adds a GUID dictionary, so per-mod lookups need not scan Mods.
 * Release matching throughout goes through ReleaseVersion.Parse and CompareTo, so versions are
 * compared as parsed values, and a string that fails to parse matches nothing. Identify, MirrorFor
 * and IsWikiRelease all end in the private ReleaseOf. MirrorFor and IsWikiRelease reach it only
 * after ListedRelease confirms the repository is the mod's own. Empty answers every query before a
 * ruleset is loaded.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>One declared incompatibility between two catalogued GUIDs.</summary>
public sealed record IndexConflict(string A, string B, BilingualText Why);

/// <summary>A release whose DLL crashes on load, listed by the versions it affects.</summary>
public sealed record IndexBroken(string Guid, IReadOnlyList<string> Versions, BilingualText Why);

/// <summary>One known conflict seen from a specific mod's side.</summary>
public sealed record KnownConflict(string OtherGuid, BilingualText Why);

/// <summary>
/// Everything <c>index.json</c> says about mods, one line each. Immutable once built and
/// replaced whole on refresh, so readers never need a lock and never see a half-finished update.
/// </summary>
public sealed class ModIndex
{
    /// <summary>
    /// Every GUID the ruleset lists as deliberately unindexed.
    /// </summary>
    public IReadOnlyList<IndexListed> Listed { get; init; } = [];

    /// <summary>
    /// Keyed with ordinal comparison, so GUID lookups are case-sensitive; it holds the first mod
    /// seen for each GUID.
    /// </summary>
    private readonly Dictionary<string, IndexMod> _byGuid;

    /// <param name="nexusIds">Nexus Mods id per mod GUID, for the ruleset's full coverage map. An explicit entry on the mod's own record still wins — see <see cref="NexusIdOf"/>.</param>
    public ModIndex(string generated, IReadOnlyList<IndexMod> mods,
        IReadOnlyList<IndexConflict> conflicts,
        IReadOnlyList<IndexBroken> broken, IReadOnlyDictionary<string, int> nexusIds)
    {
        Generated = generated;
        Mods = mods;
        Conflicts = conflicts;
        Broken = broken;
        NexusIds = nexusIds;
        _byGuid = new Dictionary<string, IndexMod>(StringComparer.Ordinal);
        // TryAdd keeps the first record when Mods repeats a GUID, so ModOf, Identify and NexusIdOf
        // see that first one while Mods still lists every duplicate; a later duplicate never
        // throws.
        foreach (var mod in mods) _byGuid.TryAdd(mod.Guid, mod);
    }

    /// <summary>When the ruleset was generated. Empty for <see cref="Empty"/>.</summary>
    public string Generated { get; }

    public IReadOnlyList<IndexMod> Mods { get; }

    /// <summary>
    /// Pairs may be recorded in either order and more than once; ConflictsOf folds them into one
    /// entry per other GUID, keeping the first Why and dropping a mod paired with itself.
    /// </summary>
    public IReadOnlyList<IndexConflict> Conflicts { get; }

    /// <summary>
    /// Read by BrokenWhy, which matches the GUID and then any listed version equal to the installed
    /// one after parsing.
    /// </summary>
    public IReadOnlyList<IndexBroken> Broken { get; }

    /// <remarks>Not every indexed mod has an entry. A mod missing from it keeps whatever Nexus id its own record carries.</remarks>
    public IReadOnlyDictionary<string, int> NexusIds { get; }

    /// <summary>The listed entry for <paramref name="guid"/>, or null when the ruleset does not list it.</summary>
    public IndexListed? ListedOf(string guid) => Listed.FirstOrDefault(listed => listed.Guid == guid);

    /// <summary>The indexed mod for <paramref name="guid"/>, or null for a mod the index does not catalogue.</summary>
    public IndexMod? ModOf(string guid) => _byGuid.TryGetValue(guid, out var mod) ? mod : null;

    /// <summary>
    /// Which catalogued release an installed build matches, by version string or by the sha256 of its
    /// DLL. A sha256 catches a re-shipped build whose version string did not move — published under
    /// the same number with different bytes — and wins over the version match, because only the
    /// bytes are what actually runs.
    /// </summary>
    public IndexRelease? Identify(string guid, string version, string? dllSha256)
    {
        if (ModOf(guid) is not { } mod) return null;
        // Hashes compare case-insensitively, so upper- and lower-case hex digests agree; releases
        // with no recorded hash are skipped, and the first matching release in list order is
        // returned.
        if (dllSha256 is not null && mod.Releases.FirstOrDefault(release =>
                release.DllSha256 is not null
                && string.Equals(release.DllSha256, dllSha256, StringComparison.OrdinalIgnoreCase)) is { } exact)
            return exact;
        // Reached when no hash was given or none matched; an installed version that does not parse
        // gives null here.
        return ReleaseOf(mod, version);
    }

    /// <summary>The ruleset's newest catalogued release of <paramref name="repository"/>, and the page it links to.</summary>
    public LatestRelease.Found? LatestOf(string repository)
    {
        // The repository compares case-insensitively, and when several mods record the same
        // repository the first in Mods wins.
        var mod = Mods.FirstOrDefault(candidate => candidate.GitHub is not null
            && string.Equals(candidate.GitHub, repository, StringComparison.OrdinalIgnoreCase));
        // Also null when the mod has releases but none whose version parses, because Newest drops
        // those.
        if (mod?.GitHub is null || Newest(mod) is not { } release) return null;
        // Expects the owner/name form, so "owner/tool" yields owner "owner" and name "tool" for
        // the result.
        var parts = mod.GitHub.Split('/');
        // The tag is built from the release version, so version 1.4.0 becomes tag v1.4.0; it is
        // returned even when the page is the mirror's mod page.
        var tag = $"v{release.Version}";
        // A recorded Slug outranks the GitHub fallback; that fallback stays for a mod with no Slug recorded.
        var page = mod.Slug is not null
            ? MirrorAddress.ModPage(mod.Slug)
            : $"https://github.com/{mod.GitHub}/releases/tag/{tag}";
        return new LatestRelease.Found(parts[0], parts[1], tag, page);
    }

    /// <summary>
    /// The ruleset release to install for a per-build download on <paramref name="repository"/> at
    /// version <paramref name="tag"/> — but only when downloads default to the ruleset's own mirrors
    /// (<paramref name="wikiDownloads"/>). Null otherwise, and when the ruleset does not list that tag.
    /// </summary>
    public IndexRelease? MirrorFor(string guid, string repository, string tag, bool wikiDownloads)
        => wikiDownloads ? ListedRelease(guid, repository, tag) : null;

    /// <summary>
    /// Whether <paramref name="zip"/> is byte-for-byte the release of <paramref name="repository"/> at
    /// version <paramref name="tag"/> the ruleset hosts on the wiki.
    /// </summary>
    public bool IsWikiRelease(string guid, string repository, string tag, byte[] zip)
        => ListedRelease(guid, repository, tag) is { } mirror && Sha256Text.Mismatch(zip, mirror) is null;

    /// <summary>
    /// The ruleset release <paramref name="guid"/> ships at version <paramref name="tag"/>, but only
    /// when <paramref name="repository"/> really is that mod's own GitHub — so the same lookup never
    /// matches one tag against a fork's. Null otherwise.
    /// </summary>
    private IndexRelease? ListedRelease(string guid, string repository, string tag)
        => ModOf(guid) is { } mod
            && mod.GitHub is { } onRec
            && repository is not null
            && string.Equals(onRec, repository, StringComparison.OrdinalIgnoreCase)
                ? ReleaseOf(mod, tag)
                : null;

    /// <summary>The ruleset's own line on an installed release, or null when the release is not listed as broken.</summary>
    public BilingualText? BrokenWhy(string guid, string version)
    {
        var wanted = ReleaseVersion.Parse(version);
        // An installed version that does not parse is never reported as broken.
        if (wanted is null) return null;
        // Listed versions that fail to parse are skipped, and the first Broken entry for the GUID
        // with an equal version supplies the text.
        return Broken.FirstOrDefault(broken => broken.Guid == guid
            && broken.Versions.Any(listed => ReleaseVersion.Parse(listed) is { } v && v.CompareTo(wanted) == 0))?.Why;
    }

    /// <summary>Every incompatibility a mod is known to have, however the ruleset recorded the pair.</summary>
    public IReadOnlyList<KnownConflict> ConflictsOf(string guid) => Conflicts
        .Where(conflict => conflict.A == guid || conflict.B == guid)
        .Select(conflict => new KnownConflict(conflict.A == guid ? conflict.B : conflict.A, conflict.Why))
        .Where(conflict => conflict.OtherGuid != guid)
        .GroupBy(conflict => conflict.OtherGuid)
        .Select(group => group.First())
        .ToList();

    /// <summary>The mod's Nexus Mods id, or null when neither the ruleset map nor the mod's own record carries one.</summary>
    public int? NexusIdOf(string guid)
    {
        // The mod's own record is checked first, matching the precedence the constructor
        // documents.
        var recorded = ModOf(guid)?.NexusId;
        if (recorded is not null) return recorded;
        // Next comes the ruleset map, then the listed entry, so a GUID that is neither catalogued
        // nor mapped can still get an id through Listed.
        return NexusIds.TryGetValue(guid, out var id) ? id : ListedOf(guid)?.NexusId;
    }

    /// <summary>The release a mod's page points at: the newest version that parses.</summary>
    public static IndexRelease? Newest(IndexMod mod) => mod.Releases
        .Select(release => (release, version: ReleaseVersion.Parse(release.Version)))
        .Where(pair => pair.version is not null)
        .OrderByDescending(pair => pair.version!)
        .Select(pair => pair.release)
        .FirstOrDefault();

    /// <summary>
    /// Shared by Identify and ListedRelease; returns the first release whose parsed version
    /// compares equal to the requested one, or null when the request does not parse.
    /// </summary>
    private static IndexRelease? ReleaseOf(IndexMod mod, string version)
    {
        var wanted = ReleaseVersion.Parse(version);
        if (wanted is null) return null;
        // A release whose own version fails to parse never matches.
        return mod.Releases.FirstOrDefault(release =>
            ReleaseVersion.Parse(release.Version) is { } released && released.CompareTo(wanted) == 0);
    }

    /// <summary>No data: every query answers null / empty. Lets callers avoid null checks for "no ruleset loaded yet".</summary>
    public static readonly ModIndex Empty = new("", [], [], [], new Dictionary<string, int>());
}
