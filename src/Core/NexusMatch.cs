/*
 * Decides which cached catalog mod an install belongs to and whether it is behind. Find first
 * looks the DLL's SHA-256 up among cached file manifests, settles on one mod from the hits, and
 * judges it from the matching files' categories, versions and ids. Only when no hash hit settles
 * on a cached mod does it compare the listed mod's version with the installed one. Versions
 * compare through ReleaseVersion.Parse, and an unparsable side counts as equal.
 */
namespace ModManager.Core;

/// <summary>
/// Works out which Nexus mod an install belongs to, and whether that mod has an upload newer than
/// the install.
/// </summary>
public static class NexusMatch
{
    public static NexusNewest? Find(NexusCache cache, int? listedId, string? installedVersion,
        string? dllSha256)
    {
        // Prefer the listed id when the dll's hash turns up under it; otherwise take the one mod
        // the hash points at, if there is exactly one.
        if (dllSha256 is not null)
        {
            var hits = cache.FilesWithDll(dllSha256);
            // Distinct makes several files of one mod count as a single candidate mod.
            var mods = hits.Select(hit => hit.ModId).Distinct().ToList();
            int? matched = null;
            // The listed id wins only when the hash also hits it. With hits in mods 10 and 20 and
            // listed id 20, 20 is taken; with listed id 30, two hits leave no match, and the code
            // falls through to the listed-id path.
            if (listedId is { } head && mods.Contains(head))
            {
                matched = head;
            }
            else if (mods.Count == 1)
            {
                matched = mods[0];
            }

            // When the matched mod is missing from the cached mod list, this is skipped and the
            // listed-id path below runs instead.
            if (matched is { } found && cache.ModById(found) is { } mod)
            {
                // The install is current when one of its matching files is a current upload that
                // is not older than the mod's version, or is the mod's newest MAIN file.
                var newestMain = cache.Files.TryGetValue(found, out var fresh)
                    ? fresh.Files.Where(file => file.Category == "MAIN").Max(file => (int?)file.FileId)
                    : null;
                // Only files of the matched mod count. An OPTIONAL file at version 1.2 against mod
                // version 1.2 compares to 0, so the install is current. An OLD_VERSION file never
                // counts.
                var current = hits.Where(hit => hit.ModId == found)
                    .Select(hit => hit.File)
                    .Any(file => Current.Contains(file.Category)
                        && (Compare(mod.Version, file.Version) <= 0 || file.FileId == newestMain));
                return new NexusNewest(found, mod.Name, mod.Version, !current);
            }
        }

        // No mod matched by hash - fall back on the listed id alone: the mod's own version,
        // against the one installed.
        if (listedId is { } listed && cache.ModById(listed) is { } listedMod)
        {
            // An unparsable version on either side compares to 0, so no update is reported.
            var newer = Compare(listedMod.Version, installedVersion) > 0;
            return new NexusNewest(listed, listedMod.Name, listedMod.Version, newer);
        }

        // Null when neither the hash nor the listed id reaches a cached mod.
        return null;
    }

    /// <summary>The categories of an upload the mod still ships.</summary>
    private static readonly string[] Current = ["MAIN", "OPTIONAL"];

    /// <summary>Compares two versions; 0 when either does not parse.</summary>
    private static int Compare(string? a, string? b)
    {
        var left = ReleaseVersion.Parse(a);
        var right = ReleaseVersion.Parse(b);
        return left is null || right is null ? 0 : left.CompareTo(right);
    }
}
