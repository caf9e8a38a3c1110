/*
 * Collects install problems from a finished scan and the mod list into one ordered list of
 * findings. The order is an untested BepInEx build, then mods whose toolkit dependency has the
 * wrong version, then GUIDs declared by more than one distinct dll, then duplicate dll copies,
 * then misplaced folders, and last a single finding that gathers every orphaned settings file.
 * Duplicate copies are worked out before GUID clashes, because a clash shared only by copies of
 * one dll is dropped. Paths are sorted ignoring case, so the output order is stable.
 */
namespace ModManager.Core;

/// <summary>
/// Problems a scan of the install can find without reading any dll for
/// more than its GUIDs.
/// </summary>
public static class HealthCheck
{
    /// <summary>The only BepInEx build these mods are tested against.</summary>
    public const string TestedBepInEx = "6.0.0-be.788";

    /// <summary>
    /// Every finding in this install, loudest first. Detection stays
    /// apart from presentation: this lists what is wrong, never how to
    /// say it.
    /// </summary>
    public static IReadOnlyList<HealthFinding> Find(InstallScan scan, IReadOnlyList<ModEntry> mods, string toolkitGuid)
    {
        var findings = new List<HealthFinding>();
        var bepInEx = BepInExFinding(scan.BepInExVersion);
        if (bepInEx is not null)
            findings.Add(bepInEx);
        findings.AddRange(OldToolkits(mods, toolkitGuid));

        // SameDlls runs first so that SameGuids can use its groups, even though copies are listed
        // after the GUID findings.
        var sameDll = SameDlls(scan.Dlls);
        findings.AddRange(SameGuids(scan.Dlls, sameDll));
        findings.AddRange(sameDll);

        findings.AddRange(Nested(scan.Folders));

        var unused = UnusedSettings(scan, mods);
        if (unused.Count > 0)
            findings.Add(new HealthFinding.UnusedSettings(unused));
        return findings;
    }

    /// <summary>Anything but the one tested build; an empty version reads nothing.</summary>
    private static HealthFinding BepInExFinding(string version)
    {
        // Build metadata after '+' is cut off, so "6.0.0-be.788+xyz" counts as the tested build.
        var installed = version.Split('+')[0].Trim();
        return installed.Length is 0 || installed == TestedBepInEx
            ? null
            : new HealthFinding.OtherBepInEx(installed);
    }

    /// <summary>
    /// Every enabled mod whose toolkit requirement the installed build
    /// does not meet. Nothing is reported when the toolkit is not installed.
    /// </summary>
    private static IEnumerable<HealthFinding> OldToolkits(
        IReadOnlyList<ModEntry> mods,
        string toolkitGuid)
    {
        // The installed version comes from the first mod entry with the toolkit GUID. If there is
        // no such entry, or its version is null, nothing is reported.
        var installed = mods.FirstOrDefault(mod => mod.Guid == toolkitGuid)?.Version;
        if (installed is null)
            return [];
        // Only dependency relations on the toolkit with status WrongVersion count. The toolkit
        // itself and mods whose state is Off are skipped, and a missing range is shown as empty
        // text.
        return mods
            .Where(mod => mod.Guid != toolkitGuid)
            .Where(mod => mod.State is not ModState.Off)
            .SelectMany(mod => mod.Relations
                .Where(relation =>
                    relation.Kind == RelationKind.Needs
                    && relation.Guid == toolkitGuid
                    && relation.Status == RelationStatus.WrongVersion)
                .Select(relation => new HealthFinding.OldToolkit(
                    mod.DisplayName,
                    relation.Range ?? "",
                    installed)))
            .ToList();
    }

    /// <summary>
    /// Matched against a folder's last path segment, ignoring case.
    /// </summary>
    private static readonly string[] MisplacedFolders = ["BepInEx", "plugins"];

    /// <summary>
    /// Linked and byte-identical copies, folded together: two copies
    /// sharing any of their paths are the same group.
    /// </summary>
    private static List<HealthFinding.SameDll> SameDlls(IReadOnlyList<FoundDll> dlls)
    {
        var groups = new List<HashSet<string>>();

        // A candidate group overlapping an earlier one joins it.
        void Join(IEnumerable<string> paths)
        {
            // Paths are deduplicated ignoring case, and a candidate with fewer than two distinct
            // paths is no duplicate.
            var group = new HashSet<string>(paths, StringComparer.OrdinalIgnoreCase);
            if (group.Count < 2)
                return;
            // Every group that overlaps the candidate is merged into it and removed, so groups
            // stay disjoint. For example, {a,b} and {c,d} with candidate {b,c} become one group
            // {a,b,c,d}. ToList takes a snapshot because groups changes inside the loop.
            foreach (var other in groups.Where(other => other.Overlaps(group)).ToList())
            {
                group.UnionWith(other);
                groups.Remove(other);
            }
            groups.Add(group);
        }

        // The first pass joins copies with the same file name in different folders. The second
        // joins byte-identical copies under any name, skipping dlls that have no hash.
        foreach (var same in dlls.GroupBy(dll => FileName(dll.Path), StringComparer.OrdinalIgnoreCase))
            Join(same.Select(dll => dll.Path));
        foreach (var same in dlls.Where(dll => dll.Sha256 is not null).GroupBy(dll => dll.Sha256))
            Join(same.Select(dll => dll.Path));

        // Each group's files are sorted, and groups are ordered by their first file.
        return groups
            .Select(group => new HealthFinding.SameDll(Sorted(group)))
            .OrderBy(group => group.Files[0], StringComparer.OrdinalIgnoreCase)
            .ToList();
    }

    /// <summary>
    /// Each dll counts each of its GUIDs once. A GUID in more than one path is reported unless all
    /// those paths lie in one copy group. With a/x.dll and b/x.dll both declaring G, nothing is
    /// reported. If c/y.dll also declares G, all three paths are listed.
    /// </summary>
    private static IEnumerable<HealthFinding> SameGuids(
        IReadOnlyList<FoundDll> dlls,
        IReadOnlyList<HealthFinding.SameDll> sameDll) =>
        dlls.SelectMany(dll => dll.Guids.Distinct().Select(guid => (guid, dll.Path)))
            .GroupBy(pair => pair.guid, StringComparer.Ordinal)
            .Select(group => (group.Key, Sorted(group.Select(pair => pair.Path))))
            .Where(group =>
                group.Item2.Count > 1
                // Copies of one dll answer to a GUID only together.
                && !sameDll.Any(copies => group.Item2.All(file => copies.Files.Contains(file, StringComparer.OrdinalIgnoreCase))))
            .OrderBy(group => group.Key, StringComparer.Ordinal)
            .Select(group => new HealthFinding.SameGuid(group.Key, group.Item2));

    /// <summary>
    /// A mod folder inside another mod's folder. Only outermost
    /// placements are reported: a folder inside the game data stands
    /// for every mod it hides.
    /// </summary>
    private static IEnumerable<HealthFinding> Nested(IReadOnlyList<string> folders)
    {
        var reported = new List<string>();
        // Sorting places a folder before the paths inside it, so an outer folder is recorded
        // before its descendants are tested. Only reported folders hide others: from
        // "Game/BepInEx" and "Game/BepInEx/plugins", only the first is kept.
        foreach (var folder in Sorted(folders))
        {
            var named = MisplacedFolders.Contains(FileName(folder), StringComparer.OrdinalIgnoreCase);
            var insideReported = reported.Any(outer => folder.StartsWith(outer + "/", StringComparison.OrdinalIgnoreCase));
            if (named && !insideReported)
                reported.Add(folder);
        }
        return reported.Select(folder => new HealthFinding.NestedFolder(folder));
    }

    /// <summary>Settings files belonging to nothing that is here anymore.</summary>
    private static IReadOnlyList<string> UnusedSettings(InstallScan scan, IReadOnlyList<ModEntry> mods)
    {
        // GUIDs known from mod entries, from dll declarations and from scan.OtherGuids, compared
        // ignoring case.
        var known = mods.Select(mod => mod.Guid)
            .Concat(scan.Dlls.SelectMany(dll => dll.Guids))
            .Concat(scan.OtherGuids)
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();

        // Settings of a mod that exists always belong to one of its dlls.
        bool owned(string file)
        {
            // A file is owned when its name without ".cfg" equals a known GUID or starts with that
            // GUID and a dot. For example, "com.a.mod.extra.cfg" belongs to "com.a.mod".
            var id = file.EndsWith(".cfg", StringComparison.OrdinalIgnoreCase) ? file[..^4] : file;
            return known.Any(guid =>
                id.Equals(guid, StringComparison.OrdinalIgnoreCase)
                || id.StartsWith(guid + ".", StringComparison.OrdinalIgnoreCase));
        }

        var open = scan.SettingsInUse.ToHashSet(StringComparer.OrdinalIgnoreCase);
        // BepInEx.cfg and files listed as in use are never reported.
        return Sorted(scan.SettingsFiles.Where(file =>
            !file.Equals("BepInEx.cfg", StringComparison.OrdinalIgnoreCase)
            && !open.Contains(file)
            && !owned(file)));
    }

    /// <summary>
    /// Returns the text after the last '/'. When there is no '/', LastIndexOf gives -1 and the
    /// whole path is returned.
    /// </summary>
    private static string FileName(string path) => path[(path.LastIndexOf('/') + 1)..];

    private static IReadOnlyList<string> Sorted(IEnumerable<string> paths) =>
        paths.OrderBy(path => path, StringComparer.OrdinalIgnoreCase).ToList();
}
