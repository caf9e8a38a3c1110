/*
 * Turns a ModsView into one plain-text report, one line per item. Text first maps each mod GUID to
 * a one-line display name and hands that lookup to every section helper, so any GUID the view
 * mentions prints as a readable name. Sections are written in a fixed order: header, mods, load
 * problems, session, conflicts, game changes and errors. Each optional section writes nothing, not
 * even its heading, when it has nothing to say. The only shared state is the StringBuilder and the
 * name lookup passed down the calls.
 */
namespace ModManager.Core;

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

/// <summary>
/// The report text. It lists the game version and each mod with its state. It then covers
/// load problems, how the last session ended and which start plan is running. After that
/// come conflicts between mods, game changes no mod reported, and this session's errors.
/// </summary>
public static class ModReport
{
    /// <summary>
    /// The most errors listed by name. Any beyond it are added to the closing "and N more" count,
    /// together with ErrorsNotKept.
    /// </summary>
    public const int MaxReportedErrors = 30;

    /// <summary>Each error's stack is cut to its first lines.</summary>
    private const int FramesPerError = 3;

    /// <summary>How many of a conflict's methods are named before the rest are counted.</summary>
    private const int ShownPerConflict = 5;

    /// <summary>How many changed tables and methods are named before the rest are counted.</summary>
    private const int ShownTables = 10;
    private const int ShownMethods = 10;

    public static string Text(ModsView view)
    {
        var text = new StringBuilder();
        // Grouping by GUID keeps ToDictionary from throwing when two entries share a GUID; the
        // first entry's name is used.
        var names = view.Mods.GroupBy(mod => mod.Guid).ToDictionary(group => group.Key, group => OneLine(group.First().DisplayName));
        // GUIDs with no matching mod entry, such as ones named only in a crash or plan, print as
        // the raw GUID.
        string NameOf(string guid) => names.TryGetValue(guid, out var name) ? name : guid;

        text.Append("Survival Log ").Append(view.GameVersion ?? "(version unknown)").Append('\n');
        text.Append("Mods (").Append(view.Mods.Count).Append("):\n");
        foreach (var mod in view.Mods)
        {
            text.Append("- ").Append(Line(mod)).Append('\n');
        }

        // The heading is written only when there is at least one problem, and each problem is
        // flattened to one line.
        if (view.Problems.Count > 0)
        {
            text.Append("Load problems:\n");
            foreach (var problem in view.Problems)
            {
                text.Append("- ").Append(OneLine(problem)).Append('\n');
            }
        }

        // The call order fixes the order of the sections in the report; every helper appends to
        // the same builder.
        AppendSession(text, view, NameOf);
        AppendConflicts(text, view, NameOf);
        AppendGameChanges(text, view, NameOf);
        AppendErrors(text, view, NameOf);
        return text.ToString();
    }

    private static void AppendSession(StringBuilder text, ModsView view, Func<string, string> nameOf)
    {
        // A null LastCrash means the last session closed normally, so nothing is written. An empty
        // list still gets a sentence, with the "no mod logged an error" wording.
        if (view.LastCrash is { } guilty)
        {
            text.Append("The last session did not close normally")
                .Append(guilty.Count > 0
                    ? ". The newest errors before it came from " + Names(guilty, nameOf)
                    : ", and no mod logged an error before it")
                .Append(".\n");
        }

        // The switch returns null for a round that is not running and for any other plan type, so
        // the pattern fails and no line is written. For example, a running round 2 with two mods
        // off writes "FIND THE PROBLEM MOD is running round 2. These mods are off for it: A, B."
        if (view.StartPlan is { } plan && plan switch
        {
            PlanView.SafeNow safe => "SAFE START is running. These mods are off for it: "
                + Names(safe.Off, nameOf),
            PlanView.Round r => r.IsRunning ? "FIND THE PROBLEM MOD is running round " + r.Number + ". These mods are off for it: "
                + Names(r.Off, nameOf) : null,
            _ => null,
        } is { } runLine)
        {
            text.Append(runLine).Append(".\n");
        }
    }

    private static void AppendConflicts(StringBuilder text, ModsView view, Func<string, string> nameOf)
    {
        // Each pair of mods is said once: two mods can overlap on several
        // methods, and what matters is that they are in the same place.
        var patched = new HashSet<string>(StringComparer.Ordinal);
        // Claim clashes get their own set, so a pair with both a patch overlap and a claim clash
        // gets a line under each.
        var claimed = new HashSet<string>(StringComparer.Ordinal);
        var lines = new List<string>();

        foreach (var mod in view.Mods)
        {
            foreach (var overlap in mod.PatchOverlaps)
            {
                // The risk test comes first, so a safe overlap never reaches Add and never takes
                // up the pair. If A lists B and B lists A, only the entry met first in view.Mods
                // order is written.
                if (overlap.Risk == PatchRisk.Harmless || !patched.Add(PairKey(mod.Guid, overlap.Guid)))
                {
                    continue;
                }

                // Within a risky pair, methods whose own risk is safe are left out of the list.
                var shared = overlap.Methods.Where(method => method.Risk != PatchRisk.Harmless).ToList();
                lines.Add(nameOf(mod.Guid) + " and " + nameOf(overlap.Guid) + " patch the same methods and " + RiskWords(overlap.Risk)
                    + ": " + Listed(shared.Select(method => method.Name + Why(method, nameOf)).ToList(), ShownPerConflict));
            }

            foreach (var overlap in mod.ClaimClashes)
            {
                if (overlap.Risk == PatchRisk.Harmless || !claimed.Add(PairKey(mod.Guid, overlap.Guid)))
                {
                    continue;
                }

                var clashes = overlap.Clashes.Where(clash => clash.Risk != PatchRisk.Harmless).ToList();
                // An empty GUID marks a clash with no second mod. Only this mod is named, with no
                // risk words.
                var named = overlap.Guid == ""
                    ? nameOf(mod.Guid)
                    : nameOf(mod.Guid) + " and " + nameOf(overlap.Guid) + " " + RiskWords(overlap.Risk);
                lines.Add($"{named}: " + Listed(clashes.Select(clash => Said(clash, nameOf(mod.Guid), nameOf(overlap.Guid), nameOf)).ToList(), ShownPerConflict));
            }
        }

        if (lines.Count == 0)
        {
            return;
        }

        text.Append("Conflicts:\n");
        foreach (var line in lines)
        {
            text.Append("- ").Append(line).Append('\n');
        }
    }

    /// <summary>
    /// LastWord names the mod that runs last, when it is known. Any reason not listed below adds
    /// nothing after the method name.
    /// </summary>
    private static string Why(SharedMethod method, Func<string, string> nameOf) => method.Reason switch
    {
        ClashReason.BothSetResult => " (both set the result" + (method.LastWord is null ? "" : ", and " + nameOf(method.LastWord) + " runs last") + ")",
        ClashReason.BothRewrite => " (both rewrite the call)",
        ClashReason.SkipDropsRewrite => " (one can skip it, which drops the other's rewrite)",
        ClashReason.BothChangeArgs => " (both change the arguments)",
        ClashReason.Skips => " (one can skip it)",
        ClashReason.Rewrites => " (one rewrites the call)",
        _ => "",
    };

    /// <summary>
    /// Safe overlaps are filtered out before this is called, so every risk other than LikelyClash
    /// reads "may clash".
    /// </summary>
    private static string RiskWords(PatchRisk risk) => risk == PatchRisk.LikelyClash ? "are likely to clash" : "may clash";

    /// <summary>What a mod said it would change, against what another one did.</summary>
    private static string Said(ClaimClash clash, string mine, string theirs, Func<string, string> nameOf) => clash.Kind switch
    {
        ClaimKind.SameRow => "both add the row " + clash.Where,
        ClaimKind.SameValue => "both set " + clash.Where + " (" + mine + " to " + clash.Mine + ", " + theirs + " to " + clash.Theirs
            + (clash.LastWord is null ? "" : ", and " + nameOf(clash.LastWord) + " wrote last") + ")",
        ClaimKind.BothHook => "both put a native hook on " + clash.Where,
        ClaimKind.HookAndPatch => "a native hook and a Harmony patch on " + clash.Where,
        ClaimKind.SameBytes => "both change the same bytes of " + clash.Where,
        ClaimKind.BytesUnderHook => "bytes changed where a hook goes, at the start of " + clash.Where,
        ClaimKind.BothAdd => "both add their own entries to " + clash.Where,
        ClaimKind.SetAfterAdded => LastName(clash, nameOf) + " replaces " + clash.Where + " after "
            + OtherName(clash, mine, theirs, nameOf) + " added to it, which can drop what " + OtherName(clash, mine, theirs, nameOf) + " added",
        ClaimKind.AddedAfterSet => OtherName(clash, mine, theirs, nameOf) + " sets " + clash.Where + " and " + LastName(clash, nameOf) + " adds to it after that",
        ClaimKind.WrittenOver => clash.Where + " is " + clash.Theirs + " now, not the " + clash.Mine + " it set, and no mod that reports its changes wrote that",
        _ => clash.Kind + " " + clash.Where,
    };

    private static string LastName(ClaimClash clash, Func<string, string> nameOf) => nameOf(clash.LastWord ?? "");

    /// <summary>
    /// Returns whichever of the two names is not the last writer, comparing display names rather
    /// than GUIDs.
    /// </summary>
    private static string OtherName(ClaimClash clash, string mine, string theirs, Func<string, string> nameOf)
        => LastName(clash, nameOf) == mine ? theirs : mine;

    private static void AppendGameChanges(StringBuilder text, ModsView view, Func<string, string> nameOf)
    {
        // Table changes print only once the data check is Done and has at least one unreported
        // table. The first ShownTables are named and the rest are counted; 14 tables give 10
        // lines, then "- and 4 more tables".
        if (view.DataCheck is DataCheck.Done data && data.Unreported is { Count: > 0 } tables)
        {
            text.Append("Game data changes no mod reported:\n");
            foreach (var table in tables.Take(ShownTables))
            {
                var writers = table.Writers.Count > 0
                    ? "; mods whose code writes this table: " + Names(table.Writers, nameOf)
                    : "; no running mod's code writes this table";

                text.Append("- ").Append(table.Table).Append(": ").Append(Counted(table)).Append(writers).Append('\n');
            }

            if (data.Unreported.Count > ShownTables)
            {
                text.Append("- and ").Append(data.Unreported.Count - ShownTables).Append(" more tables\n");
            }
        }

        if (view.CodeCheck is CodeCheck.Done { Reading.Unreported.Count: > 0 } code)
        {
            // A method with no name is shown by its function address in lowercase hex, formatted
            // with the invariant culture.
            var methods = code.Reading.Unreported
                .Select(method => method.Method ?? "the method at 0x" + method.Function.ToString("x", CultureInfo.InvariantCulture))
                .ToList();

            // Changers is one list for the whole check, so it is printed once, after all the
            // methods.
            var changers = code.Changers.Count > 0 ? "Mods whose code can change it: " + Names(code.Changers, nameOf) : "No running mod's code changes it";
            // "method" or "methods" follows the count; at most ShownMethods names are listed, and
            // the rest are counted.
            text.Append("Game code changed outside Harmony that no mod reported, in ").Append(methods.Count).Append(methods.Count == 1 ? " method: " : " methods: ")
                .Append(Listed(methods, ShownMethods)).Append('\n');
            text.Append(changers).Append(".\n");
        }
    }

    /// <summary>
    /// OrderByDescending is a stable sort, so the concatenation order, mods in view order and then
    /// OtherErrors, survives within each level.
    /// </summary>
    private static void AppendErrors(StringBuilder text, ModsView view, Func<string, string> nameOf)
    {
        // Worst level first; within a level, each mod's own errors come before
        // the ones attributed to BepInEx or the game.
        var all = view.Mods
            .SelectMany(mod => mod.Errors.Select(error => (Name: nameOf(mod.Guid), error)))
            .Concat(view.OtherErrors.Select(error => ("BepInEx or the game", error)))
            .OrderByDescending(pair => pair.error.Problem.Level)
            .ToList();

        if (all.Count == 0)
        {
            return;
        }

        text.Append("Errors this session:\n");
        foreach (var (name, error) in all.Take(MaxReportedErrors))
        {
            var problem = error.Problem;
            // Every level other than Error is labelled "warning".
            var level = problem.Level == ProblemLevel.Error ? "error" : "warning";
            // A repeat count is shown only above one; four occurrences read " x4".
            var count = problem.Count > 1 ? " x" + problem.Count : "";
            text.Append("- ").Append(name).Append(": ").Append(level).Append(count).Append(": ").Append(OneLine(problem.Message)).Append('\n');
            // Up to FramesPerError stack lines, indented under their error.
            foreach (var frame in problem.Stack.Take(FramesPerError))
            {
                text.Append("    ").Append(frame).Append('\n');
            }

            foreach (var hint in error.Clashes)
            {
                var others = string.Join(", ", hint.Guids.Select(nameOf));
                // One other mod reads "A also patches"; two or more read "A, B also patch".
                text.Append("    went through ").Append(hint.Method).Append(", which ").Append(others).Append(" also patch")
                    .Append(hint.Guids.Count == 1 ? "es" : "").Append('\n');
            }
        }

        // Errors past the limit and those that were not kept are counted, not listed.
        var withheld = Math.Max(0, all.Count - MaxReportedErrors) + view.ErrorsNotKept;
        if (withheld > 0)
        {
            text.Append("- and ").Append(withheld).Append(" more\n");
        }
    }

    private static string Line(ModEntry mod)
    {
        // An unknown state throws, so adding a ModState value without a case here stops the whole
        // report.
        var loaded = mod.State switch
        {
            ModState.Loaded => "running",
            ModState.NotLoaded => "failed to load",
            ModState.Off => "off",
            _ => throw new ArgumentOutOfRangeException(nameof(mod), mod.State, null),
        };

        // Off is the only state treated as disabled now; a mod that failed to load still counts as
        // switched on.
        var isOnNow = mod.State is not ModState.Off;
        // Uninstalling overrides everything else. Otherwise a note appears only when the next
        // start differs from now; an Off mod with IsOnNextStart true gets ", on from the next
        // start".
        var change = mod.Switch is ModSwitch.Uninstalled ? ", uninstalled from the next start"
            : mod.IsOnNextStart == isOnNow ? ""
            : mod.IsOnNextStart ? ", on from the next start" : ", off from the next start";

        return OneLine(mod.DisplayName) + " " + mod.Version + " (" + mod.Guid + ", " + mod.FileName + "): " + loaded + change;
    }

    /// <summary>
    /// Only non-zero counts are joined, each singular or plural. Two changed values and one removed
    /// row give "2 values changed, 1 row removed".
    /// </summary>
    private static string Counted(TableChanges table)
    {
        var parts = new List<string>();
        if (table.Changed > 0)
        {
            parts.Add(table.Changed + (table.Changed == 1 ? " value changed" : " values changed"));
        }

        if (table.Added > 0)
        {
            parts.Add(table.Added + (table.Added == 1 ? " row added" : " rows added"));
        }

        if (table.Removed > 0)
        {
            parts.Add(table.Removed + (table.Removed == 1 ? " row removed" : " rows removed"));
        }

        return string.Join(", ", parts);
    }

    /// <summary>
    /// With seven items and five shown, the result is "a, b, c, d, e, and 2 more".
    /// </summary>
    private static string Listed(IReadOnlyList<string> items, int shown)
        => string.Join(", ", items.Take(shown)) + (items.Count > shown ? ", and " + (items.Count - shown) + " more" : "");

    private static string Names(IEnumerable<string> guids, Func<string, string> nameOf)
        => string.Join(", ", guids.Select(nameOf));

    /// <summary>
    /// Sorting the two GUIDs by ordinal order makes (A, B) and (B, A) the same key; the newline
    /// keeps the two halves apart.
    /// </summary>
    private static string PairKey(string a, string b) => string.CompareOrdinal(a, b) < 0 ? a + "\n" + b : b + "\n" + a;

    /// <summary>
    /// Splits on CR and LF, drops empty pieces and trims each one, so "a\r\n  b " becomes "a b".
    /// </summary>
    private static string OneLine(string text) => string.Join(" ", text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(line => line.Trim()));
}
