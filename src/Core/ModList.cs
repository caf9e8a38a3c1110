/*
 * Turns a mod's discovered settings into the ordered list the screen shows, sorts mods for display
 * and reports settings whose ReturnsOf link names nothing. Arrange computes visibility over all
 * settings, drops hidden ones, orders the rest and builds each through Show.
 */
namespace ModManager.Core;

public static class ModList
{
    public static IReadOnlyList<Setting> Arrange(
        string guid,
        IEnumerable<FoundSetting> found,
        StartValues startValues,
        ApplyMode modApply = ApplyMode.Unknown)
    {
        var all = found.ToList();
        // Read by position, so it must be computed on the full list before hidden settings are
        // filtered out.
        var shown = ShowRules.Shown(all);

        var visible = all.Select((setting, index) => (setting, isShown: shown[index]))
            .Where(pair => !pair.setting.Hints.IsHidden)
            .ToList();

        var sections = visible.Select(pair => pair.setting.Section).Distinct().ToList();
        // Sections keep the order they first appear in; inside one, higher Order comes first and
        // ties keep found order, so A(0), B(0), A(5) become A(5), A(0), B(0).
        return visible
            .Select((pair, index) => (pair, index))
            .OrderBy(entry => sections.IndexOf(entry.pair.setting.Section))
            .ThenByDescending(entry => entry.pair.setting.Hints.Order)
            .ThenBy(entry => entry.index)
            .Select(entry => Show(guid, entry.pair.setting, all, startValues, modApply) with
            {
                IsShown = entry.pair.isShown
            })
            .ToList();
    }

    /// <summary>
    /// Display names are compared without case, and ties fall back to ordinal Guid so the order is
    /// stable.
    /// </summary>
    public static IReadOnlyList<ModEntry> SortByName(IEnumerable<ModEntry> mods) =>
        mods.OrderBy(mod => mod.DisplayName, StringComparer.OrdinalIgnoreCase)
            .ThenBy(mod => mod.Guid, StringComparer.Ordinal)
            .ToList();

    public static IReadOnlyList<string> LinkProblems(IReadOnlyList<FoundSetting> settings)
    {
        return settings.Where(setting =>
                setting.Hints.ReturnsOf is { } link &&
                ShowRules.Find(link, setting.Section, settings) < 0)
            .Select(setting => "ReturnsOf of " + setting.Section + "." + setting.Key + " names " +
                               setting.Hints.ReturnsOf + ", which is not a setting of this mod")
            .ToList();
    }

    private static Setting Show(string guid, FoundSetting found, IReadOnlyList<FoundSetting> all,
        StartValues startValues, ApplyMode modApply)
    {
        var id = new SettingId(guid, found.Section, found.Key);

        var hinted = found.Hints.DisplayName;
        // A hinted name that is null, empty or only whitespace falls back to a label made from the
        // key.
        var name = hinted is { Length: > 0 } && hinted.Trim().Length > 0 ? hinted : Wording.LabelFromKey(found.Key);

        var canonical = ValueInput.Canonical(found.Kind, found.Current);
        var returnsOf = found.Hints.ReturnsOf;
        // Links are searched in the full list, so a hidden setting can still be a target; an
        // unfound link becomes null and is reported by LinkProblems.
        var target = returnsOf is null ? -1 : ShowRules.Find(returnsOf, found.Section, all);

        return new Setting(id, name, Wording.SplitDescription(found.Description), found.Kind,
                ValueInput.Canonical(found.Kind, found.Default), canonical,
                startValues.Remember(id, canonical), found.Hints.IsReadOnly)
            {
                Apply = found.Apply != default(ApplyMode) ? found.Apply : modApply,
                IsAdvanced = found.Hints.IsAdvanced,
                ChoiceZh = found.Hints.ChoiceZh,
                ChoicePreview = found.Hints.ChoicePreview,
                World = found.World,
                Makes = found.Hints.Makes,
                ReturnsOf = target >= 0 ? new SettingId(guid, all[target].Section, all[target].Key) : null,
                Answer = found.Answer
            };
    }
}
