/*
 * Works out which settings show by following each setting's show-when rules back through the
 * settings they name. Evaluate calls IsShown once per index. IsShown stores each answer in a
 * shared array, so a setting named by many rules is worked out only once. A visiting set holds the
 * settings on the current chain, which is how loops are found. Shown and Problems each run a full
 * Evaluate of their own.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Decides which settings show, from their show-when rules.
/// </summary>
/// <remarks>
/// A setting shows when every rule it has names a setting that is itself shown and holds one of the rule's
/// values. A rule naming no setting, and a loop of rules, are reported and passed over.
///
/// Kept apart from the panel, so the table it runs on is testable,
/// no dependency on anything the game provides.
/// </remarks>
public static class ShowRules
{
    /// <summary>
    /// Whether each setting shows, by index.
    /// </summary>
    public static IReadOnlyList<bool> Shown(IReadOnlyList<FoundSetting> settings) => Evaluate(settings).Shown;

    /// <summary>
    /// What in the rules could not be followed, each naming the setting.
    /// </summary>
    public static IReadOnlyList<string> Problems(IReadOnlyList<FoundSetting> settings) => Evaluate(settings).Problems;

    /// <summary>
    /// Both together, sharing one pass, with each show chain followed back only once among many settings.
    /// </summary>
    static (bool[] Shown, List<string> Problems) Evaluate(IReadOnlyList<FoundSetting> settings)
    {
        // A null entry means the setting has not been decided yet.
        var answers = new bool?[settings.Count];
        var visiting = new HashSet<int>();
        var problems = new List<string>();
        for (var index = 0; index < settings.Count; index++)
        {
            IsShown(index, settings, answers, visiting, problems);
        }
        // Any setting still undecided here counts as shown.
        return (answers.Select(answer => answer ?? true).ToArray(), problems);
    }

    /// <summary>
    /// Whether one setting shows, following the chain of its rules back.
    /// </summary>
    static bool IsShown(
        int index, IReadOnlyList<FoundSetting> settings, bool?[] shown, HashSet<int> visiting, List<string> problems)
    {
        // A stored answer is returned directly, which keeps the whole evaluation close to linear.
        if (shown[index] is { } answer)
        {
            return answer;
        }
        var setting = settings[index];
        // Finding the index already on the current chain means a loop. That inner lookup counts as
        // shown, so the outer setting is decided by its other rules. For example, if A depends on
        // B and B depends on A, evaluating A reaches B, then B finds A still being visited. The
        // loop is reported against A, and B is decided by A's value.
        if (!visiting.Add(index))
        {
            problems.Add($"the show-when rules of {setting.Section}.{setting.Key} loop back to it, so the loop is passed over");
            return true;
        }
        var allRulesMet = true;
        foreach (var rule in setting.Hints.ShowWhen)
        {
            var target = Find(rule.Target, setting.Section, settings);
            if (target < 0)
            {
                // An unknown target is skipped, so it does not hide the setting.
                problems.Add($"the show-when rule of {setting.Section}.{setting.Key} names {rule.Target}, which is not a setting of this mod");
                continue;
            }
            // The current value is compared ignoring case, so "hard" meets a rule asking for
            // "Hard".
            var metByRule = rule.Values.Any(value => value.Equals(settings[target].Current, StringComparison.OrdinalIgnoreCase));
            // A target that is hidden makes the rule fail, so hiding carries down the chain. A
            // rule naming its own setting checks only that setting's value.
            if (target != index && !IsShown(target, settings, shown, visiting, problems))
            {
                metByRule = false;
            }

            // The non-short-circuit &= still checks every rule. That way every problem is reported
            // and every target's answer is stored.
            allRulesMet &= metByRule;
        }
        // The index leaves the chain once it is decided, so a later, separate path through it is
        // not taken for a loop.
        visiting.Remove(index);
        shown[index] = allRulesMet;
        return allRulesMet;
    }

    /// <summary>
    /// Finds the setting a target names: first a key in the setting's own section, then a key anywhere,
    /// then a section.key name; -1 when none matches.
    /// </summary>
    internal static int Find(string target, string ownSection, IReadOnlyList<FoundSetting> settings)
    {
        // Keys are compared by exact case. When keys repeat, the lowest index wins.
        var sectionIndex = IndexOf(settings, setting => setting.Section == ownSection && setting.Key == target);
        if (sectionIndex >= 0)
        {
            return sectionIndex;
        }
        var keyIndex = IndexOf(settings, setting => setting.Key == target);
        if (keyIndex >= 0)
        {
            return keyIndex;
        }
        // The last dot is used for the split, so "A.B.Key" gives section "A.B" and key "Key". A
        // target with no dot, or one that starts with a dot, matches nothing.
        var dot = target.LastIndexOf('.');
        if (dot <= 0)
        {
            return -1;
        }
        var section = target[..dot].Trim();
        var key = target[(dot + 1)..].Trim();
        return IndexOf(settings, setting => setting.Section == section && setting.Key == key);
    }

    static int IndexOf(IReadOnlyList<FoundSetting> settings, Func<FoundSetting, bool> matches)
    {
        for (var index = 0; index < settings.Count; index++)
        {
            if (matches(settings[index]))
            {
                return index;
            }
        }
        return -1;
    }
}
