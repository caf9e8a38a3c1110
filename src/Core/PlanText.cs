/*
 * Converts a StartPlan to a line-based text form and back. The first line names the kind of plan.
 * Each later line is a key followed by space-separated values, each percent-escaped so that spaces
 * and newlines inside a value survive. Write and Read share Line, Escape and Lines, so every key
 * that Write emits must match a key that Read looks up.
 */
using System.Globalization;

namespace ModManager.Core;

public static partial class PlanText
{
    public static string Write(StartPlan plan)
    {
        // A search plan gets one "node" line per node: guid, file and name first, then its hard
        // dependencies. Flags are written as 1 or 0, and the round uses invariant culture so the
        // text does not depend on locale.
        var lines = plan switch
        {
            StartPlan.Safe s => new[] { "safe", Line("off", s.Off) },
            StartPlan.Search s => new[]
            {
                "search", Line("id", [s.Id]), Line("round", [s.Round.ToString(CultureInfo.InvariantCulture)]),
                Line("armed", [s.IsArmed ? "1" : "0"]), Line("keptWorks", [s.KeptWorks ? "1" : "0"]),
                Line("original", s.Original), Line("kept", s.Kept), Line("suspects", s.Suspects), Line("off", s.Off),
            }.Concat(s.Nodes.Select(node => Line("node", new[] { node.Guid, node.File, node.Name }.Concat(node.HardDependencies).ToList()))).ToArray(),
            StartPlan.Found f => new[] { "found", Line("culprit", f.Culprit), Line("alsoOff", f.AlsoOff) },
            StartPlan.NotFound => ["notfound"],
            _ => throw new ArgumentOutOfRangeException(nameof(plan), plan, null),
        };
        // Every line ends with a newline; Lines drops the empty piece after the last one.
        return string.Join('\n', lines) + '\n';
    }

    public static StartPlan? Read(string text)
    {
        var entries = Lines(text);
        if (entries.Count == 0) return null;
        // The first line is skipped because it holds the plan kind. For a duplicate key only its
        // first line counts, so repeated node lines are collected separately below.
        var values = entries.Skip(1).GroupBy(line => line.Key).ToDictionary(group => group.Key, group => group.First().Values);
        IReadOnlyList<string> Value(string key) => values.TryGetValue(key, out var value) ? value : [];
        // An unknown first keyword gives null. So does a safe plan with no "off" values or a found
        // plan with no culprit.
        return entries[0].Key switch
        {
            "safe" when Value("off").Count > 0 => new StartPlan.Safe(Value("off")),
            "search" => ReadSearch(Value, entries.Where(line => line.Key == "node").Select(line => line.Values).ToList()),
            "found" when Value("culprit").Count > 0 => new StartPlan.Found(Value("culprit"), Value("alsoOff")),
            "notfound" => new StartPlan.NotFound(),
            _ => null,
        };
    }

    internal static string Escape(string value) => Uri.EscapeDataString(value);

    /// <summary>
    /// Null text counts as empty, blank lines are dropped, and runs of spaces collapse, so a line
    /// is never split into empty values.
    /// </summary>
    internal static IReadOnlyList<(string Key, IReadOnlyList<string> Values)> Lines(string text) =>
        (text ?? "").Split('\n').Select(line => line.Trim()).Where(line => line.Length > 0).Select(line => line.Split(' ', StringSplitOptions.RemoveEmptyEntries))
            .Select(parts => (parts[0], (IReadOnlyList<string>)parts.Skip(1).Select(Uri.UnescapeDataString).ToList())).ToList();

    /// <summary>
    /// An empty list writes the bare key, for example "off". Read then sees that key as having no
    /// values.
    /// </summary>
    private static string Line(string key, IReadOnlyList<string> values) =>
        values.Count == 0 ? key : key + " " + string.Join(" ", values.Select(Escape));
}
