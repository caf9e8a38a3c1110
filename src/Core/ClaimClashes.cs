/*
 * Compares the claims installed mods declare, and the runtime patches found on methods, and
 * records every pair of mods whose claims meet on the same row, field, list, method or bytes as a
 * ClaimClash with a risk. Find and WrittenOver gather (mod, other mod, clash) triples in a flat
 * list. Pairs supplies both ordered pairs, and Both adds both directions, so each mod sees every
 * overlap from its own side. Grouped folds the triples into one dictionary keyed by mod, and Merge
 * can fold two such dictionaries together again.
 */
using System.Globalization;
using ExiledToolkit;

namespace ModManager.Core;

/// Whether one mod's claims hold against another's.
public static class ClaimClashes
{
    /// How far into a method an injected hook reaches; byte changes that start
    /// before it sit under the hook.
    public const int HookBytes = 14;

    /// Where each mod's claims hold against those of every other.
    public static IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> Find(
        ClaimSet claims,
        IEnumerable<PatchedMethod> patched)
    {
        // In each entry, Guid is the mod whose report receives the clash and Other is the other
        // mod it overlaps.
        var found = new List<(string Guid, string Other, ClaimClash Clash)>();

        // Runtime patches are keyed by method name cut before any parameter list, and each key
        // maps to the distinct ids of the mods that own them. The hook and byte checks below look
        // up their method strings here unchanged.
        var patchedNames = patched
            .GroupBy(method => BareName(method.Method), StringComparer.Ordinal)
            .ToDictionary(group => group.Key, group => group
                .SelectMany(method => method.Uses)
                .Select(use => use.Guid)
                .Distinct(StringComparer.Ordinal)
                .ToList(), StringComparer.Ordinal);

        foreach (var assigned in claims.Rows.GroupBy(row => (row.Table, Row: row.Row)))
        {
            // Pairs yields both orders, so two mods claiming one row give two entries, one for
            // each side.
            foreach (var (first, second) in Pairs(assigned.Select(row => row.Guid)))
            {
                found.Add((first, second, new ClaimClash(ClaimKind.SameRow, PatchRisk.LikelyClash,
                    assigned.Key.Table + " " + assigned.Key.Row)));
            }
        }

        foreach (var group in claims.Fields.GroupBy(field => (field.Table, field.Row, field.Field)))
        {
            var where = group.Key.Table + " " + group.Key.Row + " " + group.Key.Field;
            var writes = group.ToList();
            // A mod that writes the same field twice appears twice in writes, so its pairs are
            // added once per write.
            foreach (var mine in writes)
            {
                // The later write is on top when both hold.
                foreach (var theirs in writes.Where(write => write.Guid != mine.Guid))
                {
                    // This is an exact string comparison rather than SameValue.
                    var sameValue = mine.Value == theirs.Value;
                    // The higher Order wins, and on a tie the other mod is named; for example,
                    // Orders 2 and 5 name the mod with 5. The winner is recorded only when the
                    // values differ.
                    var laterWins = mine.Order > theirs.Order ? mine.Guid : theirs.Guid;
                    found.Add((mine.Guid, theirs.Guid, new ClaimClash(
                        ClaimKind.SameValue,
                        sameValue ? PatchRisk.Harmless : PatchRisk.LikelyClash, where, mine.Value,
                        theirs.Value, sameValue ? null : laterWins)));
                }
            }
        }

        FindListClashes(claims, found);

        foreach (var written in claims.Hooks.GroupBy(hook => hook.Method, StringComparer.Ordinal))
        {
            foreach (var (first, second) in Pairs(written.Select(hook => hook.Guid)))
            {
                found.Add((first, second, new ClaimClash(ClaimKind.BothHook, PatchRisk.LikelyClash,
                    written.Key)));
            }

            // Methods that no runtime patch touches skip the hook-versus-patch check.
            if (!patchedNames.TryGetValue(written.Key, out var patchers))
            {
                continue;
            }

            foreach (var hooker in written.Select(hook => hook.Guid).Distinct(StringComparer.Ordinal))
            {
                // A runtime patch owned by the hooking mod itself is not a clash.
                foreach (var patcher in patchers.Where(guid => guid != hooker))
                {
                    Both(found, hooker, patcher, new ClaimClash(ClaimKind.HookAndPatch,
                        PatchRisk.LikelyClash, written.Key));
                }
            }
        }

        // Indexing this lookup with a method nobody hooks gives an empty sequence, so it needs no
        // guard below.
        var hookings = claims.Hooks.ToLookup(hook => hook.Method, hook => hook.Guid, StringComparer.Ordinal);

        // Byte changes that start within the first HookBytes of a method lie
        // under any hook or patch placed on that method.
        var bytesChanged = claims.Bytes
            .GroupBy(bytes => bytes.Method, StringComparer.Ordinal);
        foreach (var changed in bytesChanged)
        {
            var changes = changed.ToList();
            foreach (var (mine, theirs) in Pairs(changes.Select(bytes => bytes.Guid)))
            {
                // One range of the first mod overlapping any range of the second is enough.
                // Because Pairs gives both orders, each side records the clash.
                if (changes.Where(bytes => bytes.Guid == mine)
                    .Any(a => changes.Where(bytes => bytes.Guid == theirs)
                        .Any(b => Overlap(a, b))))
                {
                    found.Add((mine, theirs, new ClaimClash(ClaimKind.SameBytes, PatchRisk.LikelyClash,
                        changed.Key)));
                }
            }

            // Only the start offset is tested: a change at offset 10 with length 20 counts, while
            // one at offset 14 does not.
            var runsOwnBytes = changes.Where(bytes => bytes.Offset < HookBytes)
                .Select(bytes => bytes.Guid)
                .Distinct(StringComparer.Ordinal)
                .ToList();
            var patchers = patchedNames.TryGetValue(changed.Key, out var more) ? more : new List<string>();
            // Declared hooks and runtime patchers are merged, so a mod that does both is listed
            // once.
            var hookers = hookings[changed.Key].Concat(patchers).Distinct(StringComparer.Ordinal).ToList();
            foreach (var changer in runsOwnBytes)
            {
                foreach (var hooker in hookers.Where(guid => guid != changer))
                {
                    Both(found, changer, hooker, new ClaimClash(ClaimKind.BytesUnderHook,
                        PatchRisk.LikelyClash, changed.Key));
                }
            }
        }

        return Grouped(found);
    }

    /// Fields whose current value no longer matches what the last mod to claim
    /// them wrote, and what they hold instead.
    public static IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> WrittenOver(
        ClaimSet claims,
        Func<FieldClaim, string?> current)
    {
        var found = new List<(string Guid, string Other, ClaimClash Clash)>();
        foreach (var assigned in claims.Fields.GroupBy(field => (field.Table, field.Row, field.Field)))
        {
            // OrderBy is stable, so among writes sharing the top Order, the last one in
            // claims.Fields is taken.
            var last = assigned.OrderBy(field => field.Order).Last();
            // A null from current means no live value is available, and the field is skipped.
            var left = current(last);
            if (left is null || SameValue(left, last.Value))
            {
                continue;
            }

            // No other mod is named here, so the empty id gathers all of a mod's overwritten
            // fields under one overlap.
            found.Add((last.Guid, "", new ClaimClash(ClaimKind.WrittenOver, PatchRisk.LikelyClash,
                last.Table + " " + last.Row + " " + last.Field,
                last.Value, left, null)));
        }

        return Grouped(found);
    }

    /// Whether two values say the same; a number to its own printing is still it.
    public static bool SameValue(string a, string b)
    {
        if (a == b)
        {
            return true;
        }

        // Numbers are compared only when both strings parse under the invariant culture. The
        // tolerance is relative above magnitude 1 and absolute below it; for example, 1000 and
        // 1000.0005 differ by 0.0005, within 0.001, so they match.
        return double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, out var x)
            && double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, out var y)
            && Math.Abs(x - y) <= 1e-6 * Math.Max(1, Math.Abs(x));
    }

    /// Two mods' views of what they share, folded into one.
    public static IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> Merge(
        IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> a,
        IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> b) =>
        Grouped(a.Concat(b)
            .SelectMany(pair => pair.Value.SelectMany(overlap => overlap.Clashes
                .Select(clash => (pair.Key, overlap.Guid, clash))))
            .ToList());

    private static void FindListClashes(
        ClaimSet claims,
        List<(string Guid, string Other, ClaimClash Clash)> found)
    {
        // Field writes are indexed by the same key as list additions, so each addition can find
        // the writes that meet it.
        var writes = claims.Fields.ToLookup(field => (field.Table, field.Row, field.Field));
        foreach (var group in claims.Entries.GroupBy(entry => (entry.Table, entry.Row, entry.Field)))
        {
            var where = group.Key.Table + " " + group.Key.Row + " " + group.Key.Field;
            foreach (var (first, second) in Pairs(group.Select(entry => entry.Guid)))
            {
                // Two mods adding to one list is recorded but rated Harmless.
                found.Add((first, second, new ClaimClash(ClaimKind.BothAdd, PatchRisk.Harmless, where)));
            }

            foreach (var added in group)
            {
                foreach (var set in writes[group.Key].Where(write => write.Guid != added.Guid))
                {
                    // A write ordered after an addition would replace the list, so it is a
                    // LikelyClash naming the writer. An equal or earlier Order counts as added
                    // after set and names the adder.
                    var clash = set.Order > added.Order
                        ? new ClaimClash(ClaimKind.SetAfterAdded, PatchRisk.LikelyClash, where,
                            null, null, set.Guid)
                        : new ClaimClash(ClaimKind.AddedAfterSet, PatchRisk.Harmless, where,
                            null, null, added.Guid);
                    // The clash is recorded from both mods' sides.
                    Both(found, added.Guid, set.Guid, clash);
                }
            }
        }
    }

    private static void Both(
        List<(string Guid, string Other, ClaimClash Clash)> found,
        string a,
        string b,
        ClaimClash clash)
    {
        found.Add((a, b, clash));
        found.Add((b, a, clash));
    }

    /// Every ordered pair of two distinct ids, in a reading order independent of load.
    private static IEnumerable<(string First, string Second)> Pairs(IEnumerable<string> guids)
    {
        // Ordinal sorting makes the pair order independent of load order. Duplicate ids collapse,
        // so a single mod yields no pairs.
        var distinct = guids.Distinct(StringComparer.Ordinal).OrderBy(guid => guid, StringComparer.Ordinal).ToList();
        return distinct.SelectMany(mine => distinct.Where(theirs => theirs != mine)
            .Select(theirs => (mine, theirs)));
    }

    /// <summary>
    /// Ranges are half-open: offset 10 with length 4 covers 10 to 13, so it does not touch a range
    /// starting at 14.
    /// </summary>
    private static bool Overlap(BytesClaim a, BytesClaim b) =>
        a.Offset < b.Offset + b.Length && b.Offset < a.Offset + a.Length;

    private static string BareName(string method)
    {
        var paren = method.IndexOf('(');
        // "Foo.Bar(int)" becomes "Foo.Bar". A name with no parenthesis, or one starting with one,
        // is kept whole.
        return paren > 0 ? method[..paren] : method;
    }

    /// <summary>
    /// Each overlap takes the highest Risk among its clashes. Clashes are sorted by risk, kind,
    /// then place, and overlaps by risk, clash count, then id, so output order does not depend on
    /// input order.
    /// </summary>
    private static IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> Grouped(
        IReadOnlyList<(string Guid, string Other, ClaimClash Clash)> found) =>
        found.GroupBy(entry => entry.Guid, StringComparer.Ordinal)
            .ToDictionary(mod => mod.Key, mod => (IReadOnlyList<ClaimOverlap>)mod
                .GroupBy(entry => entry.Other, StringComparer.Ordinal)
                .Select(other => new ClaimOverlap(
                    other.Key,
                    other.Max(entry => entry.Clash.Risk),
                    other.Select(entry => entry.Clash).Distinct()
                        .OrderByDescending(clash => clash.Risk).ThenBy(clash => clash.Kind)
                        .ThenBy(clash => clash.Where, StringComparer.Ordinal).ToList()))
                .OrderByDescending(overlap => overlap.Risk).ThenByDescending(overlap => overlap.Clashes.Count)
                .ThenBy(overlap => overlap.Guid, StringComparer.Ordinal)
                .ToList(), StringComparer.Ordinal);
}
