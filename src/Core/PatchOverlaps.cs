/*
 * Groups patches by target method, turns each mod's patches on a method into one Side, and rates
 * every pair of mods sharing a method through Judge. Find is the entry point. SidesByMethod builds
 * the sorted method-to-mod map, each ordered pair is judged and stored under its mod, and Overlaps
 * collapses each neighbor's methods into one ranked entry. Judge and RiskOf can also be called
 * alone. Two profile records for mods and settings follow.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Раскладывает пересечения патчей разных модов в одних и тех же методах на три кучки.
///
/// <para><b>LikelyClash</b> — оба ставят результат, оба переписывают тело, или один может пропустить
/// основное тело, которое другой переписал.</para>
/// <para><b>MayClash</b> — оба меняют аргументы, один может пропустить основное тело, а другой этого
/// не проверяет, или хотя бы один переписывает тело.</para>
/// <para><b>Harmless</b> — всё остальное.</para>
/// </summary>
public static class PatchOverlaps
{
    /// <summary>
    /// Моды, которые только измеряют время чужих методов; их патчи при поиске пересечений не учитываются.
    /// </summary>
    public static readonly IReadOnlyCollection<string> MeasuringOnly = new[]
    {
        "com.dev.survivallog.perfanalyzer"
    };

    /// <param name="methods">Пропатченные методы со списком участников в каждом.</param>
    /// <returns>Для каждого мода — его соседи по методам, от самого рискованного пересечения к наименее
    /// рискованному.</returns>
    public static IReadOnlyDictionary<string, IReadOnlyList<PatchOverlap>> Find(IEnumerable<PatchedMethod> methods)
    {
        // Measuring-only mods are dropped here, so a method patched by one of them and one other
        // mod yields no pair.
        var sides = SidesByMethod(methods);

        // Keyed by mod, then by neighbor; a mod that shares no method never gets a key, so it is
        // absent from the result.
        var all = new Dictionary<string, Dictionary<string, List<SharedMethod>>>(StringComparer.Ordinal);
        // Each pair is visited in both orders, so every mod gets its own entry with its effects
        // listed first; a method with only one mod produces nothing.
        foreach (var (method, uses) in sides)
            foreach (var (guid, mine) in uses)
            foreach (var (theirGuid, theirs) in uses.Where(pair => pair.Key != guid))
            {
                // Judge is symmetric in its arguments, so both directions of a pair get the same
                // risk and reason.
                var (risk, why) = Judge(mine, theirs);

                // Когда оба ставят результат, остаётся результат того, чей SetsResult идёт последним.
                var wins = why == ClashReason.BothSetResult
                    ? mine.LastResult > theirs.LastResult ? guid : theirGuid
                    : null;
                // The winner is set only for BothSetResult. With LastResult 3 against 1 the
                // current mod is named; on equal orders the neighbor is named.
                MethodsShared(all, guid, theirGuid).Add(new SharedMethod(method, risk, mine.Effects, theirs.Effects, why, wins));
            }

        return all.ToDictionary(
            pair => pair.Key,
            pair => Overlaps(pair.Value),
            StringComparer.Ordinal);
    }

    /// <summary>
    /// Sides built here keep ChecksSkip false and LastResult -1, so any CanSkip rates at least
    /// MayClash; {CanSkip} against {ChangesArgs} gives Skips.
    /// </summary>
    public static PatchRisk RiskOf(IReadOnlyCollection<PatchEffect> mine, IReadOnlyCollection<PatchEffect> theirs) =>
        Judge(new Side(mine.ToList()), new Side(theirs.ToList())).Item1;

    /// <summary>
    /// Насколько серьёзно расходятся эти двое и почему.
    /// </summary>
    /// <param name="mine">наша сторона.</param>
    /// <param name="theirs">чужая сторона.</param>
    public static ValueTuple<PatchRisk, ClashReason> Judge(Side mine, Side theirs)
    {
        bool Both(PatchEffect effect) => mine.Effects.Contains(effect) && theirs.Effects.Contains(effect);
        bool Either(PatchEffect effect) => mine.Effects.Contains(effect) || theirs.Effects.Contains(effect);

        bool SkipsPastRewrite(Side skipper, Side other) =>
            skipper.Effects.Contains(PatchEffect.CanSkip) && other.Effects.Contains(PatchEffect.Rewrites);
        // One unchecked patch makes the whole side unchecked (see SideOf), so a skip then counts
        // against it.
        bool SkipMatters(Side skipper, Side other) =>
            skipper.Effects.Contains(PatchEffect.CanSkip) && !other.ChecksSkip;

        // Checks run from most to least serious and the first match wins: {CanSkip, Rewrites}
        // against {Rewrites} returns BothRewrite, not SkipDropsRewrite.
        if (Both(PatchEffect.SetsResult))
            return (PatchRisk.LikelyClash, ClashReason.BothSetResult);
        if (Both(PatchEffect.Rewrites))
            return (PatchRisk.LikelyClash, ClashReason.BothRewrite);
        if (SkipsPastRewrite(mine, theirs) || SkipsPastRewrite(theirs, mine))
            return (PatchRisk.LikelyClash, ClashReason.SkipDropsRewrite);
        if (Both(PatchEffect.ChangesArgs))
            return (PatchRisk.MayClash, ClashReason.BothChangeArgs);
        if (SkipMatters(mine, theirs) || SkipMatters(theirs, mine))
            return (PatchRisk.MayClash, ClashReason.Skips);
        if (Either(PatchEffect.Rewrites))
            return (PatchRisk.MayClash, ClashReason.Rewrites);
        return (PatchRisk.Harmless, ClashReason.None);
    }

    /// <summary>
    /// Both levels are ordinal SortedDictionaries, so methods and mods are walked in a fixed order.
    /// Entries naming the same method are merged before their uses are grouped by mod.
    /// </summary>
    private static SortedDictionary<string, SortedDictionary<string, Side>> SidesByMethod(IEnumerable<PatchedMethod> methods) =>
        new(methods
            .GroupBy(method => method.Method, StringComparer.Ordinal)
            .ToDictionary(
                group => group.Key,
                group => new SortedDictionary<string, Side>(group
                    .SelectMany(method => method.Uses)
                    .Where(use => !MeasuringOnly.Contains(use.Guid))
                    .GroupBy(use => use.Guid, StringComparer.Ordinal)
                    .ToDictionary(uses => uses.Key, SideOf, StringComparer.Ordinal), StringComparer.Ordinal)), StringComparer.Ordinal);

    /// <summary>
    /// Effects are deduplicated and sorted by enum value. ChecksSkip holds only if every use
    /// checks. LastResult is the highest Order among SetsResult uses, so orders 2 and 5 give 5.
    /// </summary>
    private static Side SideOf(IEnumerable<PatchUse> uses)
    {
        var list = uses.ToList();
        var sets = list.Where(use => use.Effect == PatchEffect.SetsResult).Select(use => use.Order).ToList();
        return new(
            list.Select(use => use.Effect).Distinct().OrderBy(effect => effect).ToList(),
            list.All(use => use.ChecksSkip),
            sets.Count == 0 ? -1 : sets.Max());
    }

    /// <summary>
    /// Get-or-create for the nested map: adds the mod's dictionary and the neighbor's list on first
    /// use, then returns the list to append to.
    /// </summary>
    private static List<SharedMethod> MethodsShared(Dictionary<string, Dictionary<string, List<SharedMethod>>> shared, string guid, string other)
    {
        if (!shared.TryGetValue(guid, out var byOther))
            shared[guid] = byOther = new Dictionary<string, List<SharedMethod>>(StringComparer.Ordinal);
        if (!byOther.TryGetValue(other, out var methods))
            byOther[other] = methods = new List<SharedMethod>();
        return methods;
    }

    /// <summary>
    /// A neighbor's risk is the highest among its shared methods, and ranking follows the numeric
    /// order of PatchRisk values. Neighbors sort by that risk, then by more shared methods, then by
    /// guid; each neighbor's methods sort by risk, then name.
    /// </summary>
    private static IReadOnlyList<PatchOverlap> Overlaps(Dictionary<string, List<SharedMethod>> others) =>
        others
            .Select(pair => new PatchOverlap(pair.Key, pair.Value.Max(method => method.Risk), pair.Value.OrderByDescending(method => method.Risk).ThenBy(method => method.Method, StringComparer.Ordinal).ToList()))
            .OrderByDescending(overlap => overlap.Risk)
            .ThenByDescending(overlap => overlap.Methods.Count)
            .ThenBy(overlap => overlap.Guid, StringComparer.Ordinal)
            .ToList();

    /// <summary>
    /// Что один мод делает с методом: набор его эффектов, проверяет ли каждый его патч пропуск основного
    /// тела и порядок его последнего SetsResult (-1, если такого нет).
    /// </summary>
    public sealed record Side(IReadOnlyList<PatchEffect> Effects, bool ChecksSkip = false, int LastResult = -1);
}

public sealed record ProfileMod(string Guid, string Name, string Version, bool IsOn, bool SettingsKnown = true);

public sealed record ProfileSetting(string Guid, string Section, string Key, string Value)
{
    /// <summary>
    /// Value is left out, so entries with the same guid, section and key share one Id whatever
    /// their values.
    /// </summary>
    public SettingId Id => new(Guid, Section, Key);
}
