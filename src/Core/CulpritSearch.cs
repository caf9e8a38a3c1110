/*
 * Plans a plugin-wide crash search as pure functions over mod lists and immutable plan records.
 * Begin builds round 1 from the deduplicated suspects. After and Next narrow the suspects by
 * whether the last round crashed, and Split picks whole dependency groups to turn off, until Found
 * names the culprit. AtLoad matches the previous session mark against the stored plan to choose
 * the next plan and the first-frame action. Layout and ViewOf turn a plan into per-plugin switches
 * and a front-end view.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Plans and reads the plugin-wide culprit search. Safe Start turns every switchable plugin off
/// and starts. A crash round is a binary search over those plugins. Every function here takes
/// lists and returns a fact. The steps that touch the disk, the trigger or the log stay with the
/// callers.
/// </summary>
public static class CulpritSearch
{
    /// <summary>
    /// The reason Safe Start has nothing to start, or <see langword = "null" /> when something can
    /// be turned off. Files still waiting to change come first, then an empty suspect list.
    /// </summary>
    public static StartRefusal? WhyNot(IReadOnlyList<ModEntry> mods)
    {
        // Held files are checked before the suspects, so a list with both waiting files and no
        // suspects reports FilesWaiting.
        if (mods.Any(mod => mod.Switch is ModSwitch.Held))
        {
            return StartRefusal.FilesWaiting;
        }

        return Suspects(mods).Count > 0 ? null : StartRefusal.NothingToTurnOff;
    }

    /// <summary>
    /// The switchable mods that are on for the next start and are not left unloaded, one per guid.
    /// </summary>
    public static IReadOnlyList<ModEntry> Suspects(IReadOnlyList<ModEntry> mods)
    {
        // GroupBy keeps groups in the order each guid first appears, and First keeps the earliest
        // entry. A guid listed twice therefore counts once, and the suspects keep the input order.
        return mods.Where(mod => mod.Switch is ModSwitch.Allowed { IsOnNextStart: true } &&
                                 mod.State is not ModState.NotLoaded)
                   .GroupBy(
                       mod => mod.Guid,
                       mod => mod,
                       StringComparer.Ordinal)
                   .Select(group => group.First())
                   .ToList();
    }

    /// <summary>
    /// Safe Start: every suspect off for this one start.
    /// </summary>
    public static StartPlan.Safe SafeStart(IReadOnlyList<ModEntry> mods)
    {
        return new StartPlan.Safe(Suspects(mods).Select(mod => mod.Guid).ToList());
    }

    /// <summary>
    /// Begins the search over the current suspects. The first round turns off one half of them.
    /// When no half can be split off, it turns off all of them.
    /// </summary>
    public static StartPlan.Search Begin(
        string id,
        IReadOnlyList<ModEntry> mods)
    {
        // One node per suspect, with the guids it needs, so the narrowing below works over the
        // same relations the switching does.
        var suspectMods = Suspects(mods);
        var suspects = suspectMods.Select(mod => mod.Guid).ToList();
        // Only Needs relations become edges, so other relation kinds never pull plugins into the
        // same group.
        var nodes = suspectMods.Select(mod =>
            new PluginNode(mod.Guid, mod.DisplayName, mod.FileName,
                mod.Relations.Where(relation => relation.Kind == RelationKind.Needs)
                   .Select(relation => relation.Guid)
                   .ToList()))
            .ToList();
        // A round-0 seed that RoundOf copies and increments, so the plan Begin returns is round 1.
        var firstRound = new StartPlan.Search(id, 0, suspects, [], suspects, [], false, nodes);
        var first = Split(suspects, nodes);
        // With one suspect, half is 1 but its only group would hold every suspect, so Split
        // returns nothing and this round turns that one suspect off.
        var off = first.Count > 0 ? first : suspects;
        return RoundOf(firstRound, [], suspects, off, false);
    }

    /// <summary>
    /// What follows a <see cref = "StartPlan.Search" /> round. A Test round that crashed gives
    /// <see cref = "StartPlan.NotFound" />; one that did not crash names its suspects as
    /// <see cref = "StartPlan.Found" />. Otherwise a crash narrows the suspects to the group the
    /// round kept on. A start without a crash clears that group and narrows to what was off.
    /// </summary>
    public static StartPlan After(StartPlan.Search round, bool hasCrashed)
    {
        if (round.IsTest)
        {
            // A test round ends the search at once: a crash means nothing is found, and a start
            // without one names the round's suspects.
            return hasCrashed ? new StartPlan.NotFound() : Found(round.Suspects, round);
        }

        // The suspects this round left on, in the order the round sorted them.
        var leftOn = round.Suspects.Where(guid => !round.Off.Contains(guid)).ToList();

        // A crash puts the culprit among the plugins left on, so those become the suspects while
        // Kept and KeptWorks carry over. A start without one clears the plugins left on into Kept,
        // narrows the suspects to what was off, and sets KeptWorks. Example: suspects A,B,C,D with
        // A,B off. A crash gives suspects C,D. No crash gives kept C,D and suspects A,B.
        return hasCrashed
            ? Next(round, round.Kept, leftOn, round.KeptWorks)
            : Next(round, [.. round.Kept, .. leftOn], round.Off, true);
    }

    /// <summary>
    /// Whether each of the search's original plugins is on under the next plan. A round uses its
    /// own switching. A found culprit and the plugins that stop with it are off. Anything else
    /// leaves every plugin on.
    /// </summary>
    public static IReadOnlyDictionary<string, bool> Layout(StartPlan.Search from, StartPlan next)
    {
        // ToDictionary compares guids ordinally and throws if Original holds the same guid twice.
        return from.Original.ToDictionary(
            guid => guid,
            guid => next switch
            {
                StartPlan.Search search => search.IsOn(guid),
                StartPlan.Found found => !found.Culprit.Contains(guid) && !found.AlsoOff.Contains(guid),
                _ => true,
            },
            StringComparer.Ordinal);
    }

    /// <summary>
    /// The continuation of a round. When the suspects cannot be split any further and the kept
    /// group works, they are the culprit. Otherwise a new round starts.
    /// </summary>
    private static StartPlan Next(
        StartPlan.Search last,
        IReadOnlyList<string> kept,
        IReadOnlyList<string> suspects,
        bool keptWorks)
    {
        var off = Split(suspects, last.Nodes);
        // Example: suspects [D]. Split returns nothing. With keptWorks true, D is the culprit.
        // Otherwise the next round turns D off by itself, so a start without a crash can confirm
        // it.
        if (off.Count == 0 && keptWorks)
        {
            return Found(suspects, last);
        }

        return RoundOf(last, kept, suspects, off.Count > 0 ? off : suspects, keptWorks);
    }

    /// <summary>
    /// The round with the given suspects and turn-off set. It is not armed until the round arms
    /// it.
    /// </summary>
    private static StartPlan.Search RoundOf(
        StartPlan.Search last,
        IReadOnlyList<string> kept,
        IReadOnlyList<string> suspects,
        IReadOnlyList<string> off,
        bool keptWorks)
    {
        // The with expression copies every other member of the last round, such as its nodes and
        // original list, so only these fields change from round to round.
        return last with
        {
            Round = last.Round + 1,
            Kept = kept, Suspects = suspects, Off = off, KeptWorks = keptWorks,
            // Every new round starts unarmed, whatever the last round's armed state was.
            IsArmed = false
        };
    }

    /// <summary>
    /// The round's turn-off set: whole groups of suspects that stop together, smallest first and
    /// then by name. Groups are taken until half of the suspects is reached. A set that would hold
    /// every suspect is never taken.
    /// </summary>
    private static IReadOnlyList<string> Split(
        IReadOnlyList<string> suspects,
        IReadOnlyList<PluginNode> nodes)
    {
        // Half rounds down but is never below 1: 5 suspects give 2, and 1 suspect gives 1.
        var half = Math.Max(1, suspects.Count / 2);

        // Only the current suspects' nodes are passed to GroupOf, so a group is built from
        // suspects alone.
        var inSearch = nodes.Where(node => suspects.Contains(node.Guid)).ToList();
        // Groups are ordered by size, then by display name ignoring case, then by ordinal guid, so
        // the same suspects always split the same way. Each suspect contributes its own group, so
        // overlapping groups can repeat, and Union absorbs the repeats.
        IReadOnlyList<IReadOnlyList<string>> choices =
        [
            .. suspects
              .Select(guid => (Guid: guid, Group: GroupOf(guid, inSearch)))
              .OrderBy(candidate => candidate.Group.Count)
              .ThenBy(candidate => NameOf(candidate.Guid, inSearch),
                      StringComparer.OrdinalIgnoreCase)
              .ThenBy(candidate => candidate.Guid, StringComparer.Ordinal)
              .Select(candidate => candidate.Group)
        ];
        var off = new HashSet<string>(StringComparer.Ordinal);
        foreach (var candidate in choices)
        {
            if (off.Count >= half)
            {
                break;
            }

            var union = off.Union(candidate).ToHashSet(StringComparer.Ordinal);
            if (union.Count == suspects.Count)
            {
                continue; // Every suspect off would decide nothing; try the next group.
            }

            // The first group is taken at any size as long as it leaves a suspect on. Later groups
            // are taken only while the union stays within half. Example: A,B,C,D as single groups
            // give half 2. A is taken, then B, and the loop stops.
            if (off.Count == 0 || union.Count <= half)
            {
                off = union;
            }
        }

        // The result follows the suspects' order, not the order the groups were chosen.
        return suspects.Where(off.Contains).ToList();
    }

    /// <summary>
    /// The plugin together with the plugins that stop when it is off.
    /// </summary>
    private static IReadOnlyList<string> GroupOf(
        string guid,
        IReadOnlyList<PluginNode> nodes)
    {
        var node = NodeOf(guid, nodes);
        if (node is null)
        {
            // A guid without a node forms a group of its own.
            return [guid];
        }

        // The plugin comes first, followed by the guids SwitchPlanner.StopsWith returns for its
        // node.
        return SwitchPlanner.StopsWith(node, nodes).Select(other => other.Guid).Prepend(guid).ToList();
    }

    /// <summary>
    /// The culprit, together with the original plugins that stop with it and are not themselves
    /// the culprit.
    /// </summary>
    private static StartPlan.Found Found(
        IReadOnlyList<string> culprit,
        StartPlan.Search search)
    {
        // Groups here use all of the search's nodes, not only the remaining suspects. AlsoOff
        // therefore follows Original order and leaves out the culprit.
        var stopped = culprit
                      .SelectMany(guid => GroupOf(guid, search.Nodes))
                      .ToHashSet(StringComparer.Ordinal);
        var alsoOff = search.Original
                            .Where(guid => stopped.Contains(guid) && !culprit.Contains(guid))
                            .ToList();
        return new StartPlan.Found(culprit, alsoOff);
    }

    private static PluginNode? NodeOf(string guid, IReadOnlyList<PluginNode> nodes)
    {
        return nodes.FirstOrDefault(node => node.Guid == guid);
    }

    private static string NameOf(string guid, IReadOnlyList<PluginNode> nodes)
    {
        // A missing node sorts by its guid instead of a name.
        return NodeOf(guid, nodes)?.Name ?? guid;
    }

    /// <summary>
    /// Reads the last session mark at load against the stored plan. An armed round the open mark
    /// answers has crashed and moves on. An armed round it does not answer is set again. An
    /// unarmed round goes on after a crash when answered and is armed otherwise. Safe Start ends.
    /// Any other plan passes on the error mods of a still open session.
    /// </summary>
    public static StartRead AtLoad(SessionMark? last, StartPlan plan)
    {
        // Only a mark whose session is still open answers a plan, through its Round. A closed or
        // missing mark answers nothing.
        var answered = last is { IsClosed: false } ? last.Round : null;
        var roundRunning = last is { IsClosed: false };

        switch (plan)
        {
            // Case order matters: each answered case must come before the general case with the
            // same armed state. This is the only case that reports IsPlanChanged.
            case StartPlan.Search { IsArmed: true } round when answered == round.Token:
            {
                var next = After(round, hasCrashed: true);
                // Found and NotFound carry no token, so the first frame then does nothing instead
                // of arming.
                var token = next is StartPlan.Search n ? n.Token : null;
                return new StartRead(next, token, token,
                    HasRoundCrashed: true, LastCrash: null, IsPlanChanged: true,
                    token is null ? AtFirstFrame.Nothing : AtFirstFrame.Arm);
            }
            // An armed round with no open answer is kept as is, with no tokens, and is set again
            // on the first frame.
            case StartPlan.Search { IsArmed: true } round:
                return new StartRead(round, null, null, HasRoundCrashed: false, LastCrash: null, IsPlanChanged: false,
                    AtFirstFrame.SetRoundAgain);
            // An unarmed round that the open mark answers keeps its token in the second place
            // only, and goes on after the crash.
            case StartPlan.Search round when answered == round.Token:
                return new StartRead(round, round.Token, null, HasRoundCrashed: true, LastCrash: null, IsPlanChanged: false,
                    AtFirstFrame.GoOnAfterCrash);
            // An unarmed, unanswered round carries its token in both places and is armed on the
            // first frame.
            case StartPlan.Search round:
                return new StartRead(round, round.Token, round.Token, HasRoundCrashed: false, LastCrash: null, IsPlanChanged: false,
                    AtFirstFrame.Arm);
            case StartPlan.Safe:
                // Safe Start's one round settles nothing and reports no crashed mods.
                return new StartRead(plan, null, null, HasRoundCrashed: false, LastCrash: null, IsPlanChanged: false,
                    AtFirstFrame.EndSafeStart);
            default:
                // For other plans, an open session passes on its ErrorMods, or an empty array when
                // it has none. A closed or missing mark gives null.
                return new StartRead(plan, null, null, HasRoundCrashed: false, LastCrash: roundRunning ? last?.ErrorMods ?? Array.Empty<string>() : null,
                    IsPlanChanged: false, AtFirstFrame.Nothing);
        }
    }

    /// <summary>
    /// What a front end may show of the plan: the Safe Start set, the running round with the
    /// plugins it has off and whether it is answered, the found culprit, the search that found
    /// nothing, or nothing at all.
    /// </summary>
    public static PlanView ViewOf(StartPlan plan, string? answers, bool hasRoundCrashed)
    {
        // The round view lists the Original guids the round has off, in Original order, and counts
        // it as answered when answers equals the round's token.
        return plan switch
        {
            StartPlan.Safe safe => new PlanView.SafeSet(safe.Off),
            StartPlan.Search search => new PlanView.Round(search.Round,
                search.Original.Where(guid => !search.IsOn(guid)).ToList(), search.Suspects.Count,
                search.IsTest, IsRunning: answers == search.Token,
                hasRoundCrashed),
            StartPlan.Found found => new PlanView.Found(found.Culprit, found.AlsoOff),
            StartPlan.NotFound => new PlanView.NotFound(),
            _ => new PlanView.None(),
        };
    }
}
