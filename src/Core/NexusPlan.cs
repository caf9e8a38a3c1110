/*
 * Plans a refresh in stages. Candidates picks the mods worth checking, and NeedFiles narrows them
 * to those whose saved file list is missing or stale. NeedManifests then picks a bounded batch of
 * unread manifests. It chooses only among files held in the dictionary it is given, so those file
 * lists have to be read first. Merge folds the results into a new cache, dropping file lists of
 * mods no longer in the catalog and manifests that no remaining file points at.
 */
using System.Text.Json;

namespace ModManager.Core;

/// <summary>
/// Plans which Nexus reads a refresh makes, and merges what was read into the saved cache.
/// </summary>
public static class NexusPlan
{
    /// <summary>Categories ranked below this are current uploads.</summary>
    private const int CurrentCategories = 2; // MAIN and OPTIONAL

    /// <summary>Which mods to question, from the full list and the ids the installs name.</summary>
    public static IReadOnlyList<int> Candidates(
        IReadOnlyList<NexusMod> mods, IReadOnlySet<int> ours, IReadOnlyList<int?> foreign)
    {
        // With no installs to match, no reads are planned at all.
        if (foreign.Count is 0)
        {
            return [];
        }

        // Our own mods are skipped. When any install has no id, every other mod is a candidate;
        // otherwise only the listed ones are.
        var anyUnlisted = foreign.Any(id => id is null);
        // OfType<int> drops the null ids, leaving only the listed ones.
        var listed = foreign.OfType<int>().ToHashSet();
        // For installs [5, null], every mod not ours is a candidate; for [5, 7], only mods 5 and 7
        // are. Distinct is needed because an id can repeat in the catalog list.
        return mods
            .Where(mod => !ours.Contains(mod.ModId))
            .Where(mod => !string.Equals(mod.Uploader, "BradaRen", StringComparison.OrdinalIgnoreCase))
            .Where(mod => anyUnlisted || listed.Contains(mod.ModId))
            .Select(mod => mod.ModId)
            .Distinct()
            .ToList();
    }

    /// <summary>Of them, the ones whose file list the saved copy lacks or holds from an older update.</summary>
    public static IReadOnlyList<int> NeedFiles(
        IReadOnlyList<int> candidates, IReadOnlyList<NexusMod> mods, NexusCache saved)
    {
        // A mod can appear more than once in the list; its first entry says when it changed.
        var updated = mods.GroupBy(mod => mod.ModId).ToDictionary(group => group.Key, group => group.First().UpdatedAt);
        // A candidate is kept when no list is saved for it, when the catalog has no entry for it,
        // or when the saved stamp differs from the catalog's. A list saved at one update time is
        // fetched again once the catalog shows another.
        return candidates.Where(id =>
                !saved.Files.TryGetValue(id, out var held) || !updated.TryGetValue(id, out var changed) || held.UpdatedAt != changed)
            .ToList();
    }

    /// <summary>
    /// The manifests of the candidates' files not read yet, at most <paramref name="max"/>:
    /// current uploads first, then those of mods whose names are likest the wanted names, then by
    /// category and newest file.
    /// </summary>
    public static IReadOnlyList<string> NeedManifests(
        IReadOnlyList<int> candidates, IReadOnlyDictionary<int, NexusFiles> files,
        IReadOnlyDictionary<string, IReadOnlyList<string>> read, int max,
        IReadOnlyList<NexusMod>? mods = null, IReadOnlyList<string>? wanted = null)
    {
        // Without mods or wanted names every likeness is zero.
        var names = (mods ?? [])
            .GroupBy(mod => mod.ModId)
            .ToDictionary(group => group.Key, group => group.First().Name);
        // Wanted names made only of filler words are dropped, so they cannot affect the scores.
        var wantedWords = (wanted ?? []).Select(NameWords.Of).Where(words => words.Count > 0).ToList();
        // Distinct keeps ToDictionary from throwing on a candidate id that appears twice.
        var likeness = candidates.Distinct().ToDictionary(
            id => id, id => names.TryGetValue(id, out var name) ? NameWords.Likeness(NameWords.Of(name), wantedWords) : 0);
        // Rank 0 and 1 (MAIN, OPTIONAL) sort before every other category, including unknown ones.
        // A MAIN file of a mod with likeness 0 therefore comes before an OLD_VERSION file of a mod
        // with likeness 3. Distinct keeps the first, best-placed copy of a shared Uri before Take
        // cuts the batch; a max of zero or less yields an empty list.
        return candidates
            .SelectMany(id => files.TryGetValue(id, out var saved) ? saved.Files : [],
                (id, file) => (ModId: id, File: file))
            .Where(pair => !read.ContainsKey(pair.File.Uri))
            .OrderBy(pair => Rank(pair.File.Category) >= CurrentCategories ? 1 : 0)
                .ThenByDescending(pair => likeness[pair.ModId])
                .ThenBy(pair => Rank(pair.File.Category))
                .ThenByDescending(pair => pair.File.FileId)
            .Select(pair => pair.File.Uri)
            .Distinct(StringComparer.Ordinal)
            .Take(max)
            .ToList();
    }

    /// <summary>The saved file lists of mods still listed, with the freshly read ones put over them.</summary>
    public static IReadOnlyDictionary<int, NexusFiles> MergeFiles(
        IReadOnlyList<NexusMod> mods, NexusCache saved, IReadOnlyDictionary<int, NexusFiles> fresh)
    {
        var listed = mods.Select(mod => mod.ModId).ToHashSet();
        // Copies into a mutable dictionary, leaving out saved lists of mods the catalog no longer
        // lists.
        var files = saved.Files.Where(pair => listed.Contains(pair.Key)).ToDictionary(pair => pair.Key, pair => pair.Value);
        foreach (var (modId, held) in fresh)
        {
            // Fresh lists replace saved ones and are added even for ids not in the catalog list.
            files[modId] = held;
        }

        return files;
    }

    /// <summary>The cache after a refresh: merged file lists and manifests.</summary>
    public static NexusCache Merge(
        DateTimeOffset checkedAt, IReadOnlyList<NexusMod> mods, NexusCache saved,
        IReadOnlyDictionary<int, NexusFiles> fresh, IReadOnlyDictionary<string, IReadOnlyList<string>> manifests)
    {
        // Keep only the saved manifests some listed file still points at; fresh ones replace them.
        var files = MergeFiles(mods, saved, fresh);
        // Built from the merged lists, so a saved manifest is dropped when a fresh list no longer
        // holds its file.
        var pointedTo = files.Values.SelectMany(list => list.Files).Select(file => file.Uri).ToHashSet();
        var merged = saved.Manifests.Where(pair => pointedTo.Contains(pair.Key))
            .ToDictionary(pair => pair.Key, pair => pair.Value);
        foreach (var (file, dlls) in manifests)
        {
            // Fresh manifests are kept even when no listed file points at them.
            merged[file] = dlls;
        }

        return new NexusCache(checkedAt, mods, files, merged);
    }

    /// <summary>The order file categories sort in.</summary>
    private static readonly string[] CategoryOrder = ["MAIN", "OPTIONAL", "OLD_VERSION", "ARCHIVED"];

    /// <summary>Where a file category sorts, unknown ones last.</summary>
    private static int Rank(string? category)
    {
        var index = Array.IndexOf(CategoryOrder, category);
        // Unknown or null categories rank 4, after ARCHIVED.
        return index < 0 ? CategoryOrder.Length : index;
    }
}
