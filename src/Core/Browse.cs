/*
 * Builds the Browse tab's cards and judges a DLL fetched from one. List maps Nexus ids to guids
 * from the index, makes one card per distinct Nexus page, then one for each indexed or listed mod
 * no page claimed, and passes every card through With for install state and unfetched needs.
 * TargetOf decides every card's support: it is called once with the live wikiDownloads setting and
 * once with true, which separates Installable from WikiOnly. Judge is separate and runs on a scan
 * after a fetch. Nothing here keeps state between calls.
 */
using System.Text.RegularExpressions;

namespace ModManager.Core;

/// <summary>
/// Bringing a mod that is NOT installed to the player: the Browse tab's cards, what pressing a card's button would fetch,
/// and the verdict on a fetched DLL.
/// </summary>
public static class Browse
{
    /// <summary>Our mod packaging: the plugin's DLL name plus a release number ("MoreFPS-0.8.0.zip").</summary>
    private static readonly Regex WikiZip = new(@"^([A-Za-z0-9_]+)-\d+\.\d+\.\d+\.zip$", RegexOptions.CultureInvariant);

    /// <summary>What pressing the card's button will do. Null when the index cannot say where the mod comes from.</summary>
    public static FreshTarget? TargetOf(ModIndex index, string guid, bool wikiDownloads)
    {
        // An indexed mod wins over a listed one with the same guid; the listing is only consulted
        // when ModOf finds nothing.
        IndexMod? indexed = index.ModOf(guid);
        if (indexed != null)
        {
            var release = ModIndex.Newest(indexed);
            var match = release == null ? null : WikiZip.Match(release.File);
            // No release, or a file not named name-x.y.z.zip, gives null without falling back to
            // the listing: "MoreFPS-0.8.0.zip" matches, while "MoreFPS-0.8.zip" or
            // "More-FPS-1.0.0.zip" do not, since the name allows no hyphen.
            if (match?.Success != true)
            {
                return null;
            }

            // The DLL name comes from the zip name, so "MoreFPS-0.8.0.zip" gives "MoreFPS.dll".
            var dll = match.Groups[1].Value + ".dll";
            // With wiki downloads on, the target carries the release and no GitHub source. With
            // them off, only a GitHub source will do, so an indexed mod without one yields null
            // here but a target when called with true.
            return wikiDownloads
                ? new FreshTarget(indexed.Guid, indexed.Name, dll, release, null)
                : indexed.GitHub == null ? null : new FreshTarget(indexed.Guid, indexed.Name, dll, null, indexed.GitHub);
        }

        // A listed mod's target never carries a release, so it is the same whichever way
        // wikiDownloads is set.
        IndexListed? listed = index.ListedOf(guid);
        return listed == null ? null : new FreshTarget(listed.Guid, listed.Name, listed.Dll, null, listed.GitHub);
    }

    /// <summary>
    /// Every card of the Browse tab: the Nexus listing of this game joined with the index by NexusId, then every indexed or
    /// listed mod that no Nexus entry claimed. <paramref name="installOf"/> reads the live install state of a mod;
    /// <paramref name="freshOf"/> is that mod's last fresh install, whose missing needs the card names.
    /// </summary>
    /// <remarks>Pure over its inputs: "is installed" is the union of the mods' own GUIDs and their Nexus ids, so a
    /// mod the index maps to a nexus page under another guid, or one installed by hand, is still recognised.</remarks>
    public static IReadOnlyList<BrowseMod> List(NexusCache nexus, ModIndex index, IReadOnlySet<string> installedGuids, IReadOnlySet<int> installedNexusIds, Func<string, InstallState> installOf, Func<string, FreshInstall?> freshOf, bool wikiDownloads)
    {
        // the Nexus id of each known mod: the index's mods first, a listed mod only where no indexed mod has that id
        Dictionary<int, string> guidByNexus = [];
        // TryAdd keeps the first guid for an id, so a Nexus id shared by two indexed mods maps to
        // the earlier one, and listed mods only fill ids still free.
        foreach (var mod in index.Mods.Where(mod => mod.NexusId != null))
        {
            guidByNexus.TryAdd(mod.NexusId!.Value, mod.Guid);
        }

        foreach (var listed in index.Listed.Where(listed => listed.NexusId != null))
        {
            guidByNexus.TryAdd(listed.NexusId!.Value, listed.Guid);
        }

        // An index with no entries at all is read as not loaded, which turns an unmapped page into
        // Unknown instead of Manual.
        bool catalogLoaded = index.Mods.Count > 0 || index.Listed.Count > 0;
        List<BrowseMod> built = [];
        // Nexus pages per id, deduped
        HashSet<string> seenGuids = new(StringComparer.Ordinal);
        // The listing can hold a mod id more than once; only the first page of each id becomes a
        // card.
        foreach (var page in nexus.Mods.GroupBy(mod => mod.ModId).Select(group => group.First()))
        {
            string? guid = guidByNexus.TryGetValue(page.ModId, out var g) ? g : null;
            if (guid != null)
            {
                // Recording the guid keeps the second loop from making a second card for the same
                // mod.
                seenGuids.Add(guid);
            }

            // A page also counts as installed through its Nexus id, which catches a mod installed
            // by hand or under another guid.
            bool isInstalled = (guid != null && installedGuids.Contains(guid)) || installedNexusIds.Contains(page.ModId);
            // Checked in order: installed, fetchable now, fetchable only with wiki downloads, then
            // unmapped. For example, a mapped mod with a wiki release and no GitHub source, with
            // wiki downloads off, is WikiOnly.
            BrowseSupport support = isInstalled ? BrowseSupport.Installed
                : guid != null && TargetOf(index, guid, wikiDownloads) != null ? BrowseSupport.Installable
                : guid != null && TargetOf(index, guid, true) != null ? BrowseSupport.WikiOnly
                : catalogLoaded ? BrowseSupport.Manual : BrowseSupport.Unknown;
            // An unmapped page gets the id "nexus:" plus its mod id (page 42 gives "nexus:42") and
            // a null Guid, so With leaves it without install state.
            built.Add(With(new BrowseMod(
                guid ?? "nexus:" + page.ModId,
                page.Name,
                page.Summary,
                page.Uploader,
                page.Version,
                page.UpdatedAt,
                page.Endorsements,
                page.Downloads,
                page.Thumbnail,
                page.ModId,
                guid,
                support), index, installedGuids, installOf, freshOf, wikiDownloads));
        }

        // every mod the index knows that no Nexus entry claimed, as long as there is something to fetch for it
        foreach (var mod in index.Mods
                     .Select(mod => (Guid: mod.Guid, Name: mod.Name, NexusId: mod.NexusId, Version: ModIndex.Newest(mod)?.Version ?? ""))
                     .Concat(index.Listed.Select(listed => ((string Guid, string Name, int? NexusId, string Version))(listed.Guid, listed.Name, listed.NexusId, "")))
                     .Where(mod => seenGuids.Add(mod.Guid) && TargetOf(index, mod.Guid, true) != null))
        {
            // In the Where above, seenGuids.Add both filters and records, so a guid in both Mods
            // and Listed gives one card, the indexed one first in the Concat. Only mods fetchable
            // with wiki downloads on get here, so support is never Manual or Unknown,
            // and installed is judged by guid alone.
            BrowseSupport support = installedGuids.Contains(mod.Guid) ? BrowseSupport.Installed
                : TargetOf(index, mod.Guid, wikiDownloads) != null ? BrowseSupport.Installable : BrowseSupport.WikiOnly;
            // These cards have no Nexus details: empty text, zero counts and no thumbnail; a
            // listed mod's version is empty.
            built.Add(With(new BrowseMod(mod.Guid, mod.Name, "", "", mod.Version, "", 0, 0, null, mod.NexusId, mod.Guid, support), index, installedGuids, installOf, freshOf, wikiDownloads));
        }

        return built;
    }

    /// <summary>Every Nexus id the installed mods carry (their own info, the index's nexus map and their known Nexus page): the list marks these cards installed.</summary>
    public static IReadOnlySet<int> InstalledNexusIds(IEnumerable<ModEntry> installed, ModIndex index)
    {
        // Each installed mod gives up to three ids; OfType drops the nulls and the set collapses
        // repeats.
        return installed.SelectMany(mod => new int?[] { mod.Info.NexusId, index.NexusIdOf(mod.Guid), mod.Known.Nexus?.ModId })
            .OfType<int>().ToHashSet();
    }

    /// <summary>The card with its install state attached, and the needs that one press of its button would not bring.</summary>
    private static BrowseMod With(BrowseMod mod, ModIndex index, IReadOnlySet<string> installedGuids, Func<string, InstallState> installOf, Func<string, FreshInstall?> freshOf, bool wikiDownloads)
    {
        // Unmapped and installed cards come back unchanged, so freshOf and installOf are never
        // called for them.
        if (mod.Guid == null || mod.Support == BrowseSupport.Installed)
        {
            return mod; // no candidate to install — the card has no action, and no install state or needs to carry
        }

        // Without a fresh install the card names no needs.
        FreshInstall? fresh = freshOf(mod.Guid);
        // Needs keeps the missing needs that this button cannot fetch under the current setting.
        // Fresh needs ["A","B","A"] with A installed and B not fetchable give one need, B, named
        // from the index.
        return mod with
        {
            Install = installOf(mod.Guid),
            IsFresh = fresh != null,
            // the missing needs that this button will not fetch, named
            Needs = fresh == null ? [] : MissingNeeds(fresh.Needs, installedGuids, index, installOf).Where(need => TargetOf(index, need, wikiDownloads) == null)
                .Select(need => NeedOf(need, index)).ToList(),
        };
    }

    /// <summary>A need, named for the player (falling back to its guid) and with its Nexus page where the index says one.</summary>
    private static BrowseNeed NeedOf(string guid, ModIndex index) => new(index.ModOf(guid)?.Name ?? index.ListedOf(guid)?.Name ?? guid, index.NexusIdOf(guid));

    /// <summary>The needs (by guid, each once, in declaration order) that are not installed and not already installing, installed or awaiting approval. Pure over its inputs.</summary>
    public static IReadOnlyList<string> MissingNeeds(IEnumerable<string> needs, IReadOnlySet<string> installedGuids, ModIndex index, Func<string, InstallState> installOf) =>
        needs.Distinct(StringComparer.Ordinal)
            .Where(guid => !installedGuids.Contains(guid)
                && installOf(guid) is not (InstallState.Installing or InstallState.Installed or InstallState.NeedsApproval))
            .ToList();

    /// <summary>
    /// The verdict for a browsed fetch: an unreadable DLL, or one that does not hold the plugin with this guid, is rejected;
    /// otherwise a wiki release or a DLL without powers is clear, and any other needs approval of its powers. Pure over its inputs.
    /// </summary>
    public static UpdateVerdict Judge(string guid, DllScan scan, bool isWikiRelease)
    {
        // An unreadable scan is rejected first, carrying its own reason.
        if (scan is DllScan.Unreadable unreadable)
        {
            return new UpdateVerdict.Rejected("its DLL could not be read (" + unreadable.Reason + ")");
        }

        // Guids compare ordinally; a DLL holding several plugins passes as long as one of them is
        // this guid.
        if (scan is DllScan.Read read && !read.PluginGuids.Contains(guid, StringComparer.Ordinal))
        {
            return new UpdateVerdict.Rejected(read.PluginGuids.Count == 0 ? "its DLL holds no BepInEx plugin" : "its DLL is a different mod (" + string.Join(", ", read.PluginGuids) + ")");
        }

        // Powers are deduplicated and sorted so the same DLL always asks for approval in the same
        // order. A wiki release is clear whatever powers it uses.
        List<Power> powers = scan.Powers.Distinct().OrderBy(power => power).ToList();
        return isWikiRelease || powers.Count == 0 ? new UpdateVerdict.Clear() : new UpdateVerdict.NeedsApproval(powers);
    }
}
