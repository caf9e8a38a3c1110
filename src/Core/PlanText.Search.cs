/*
 * The search half of PlanText.Read: turns the lines Write gives a search plan back into the plan.
 * A search without an id or a whole round number, or with a node line short of guid, file and
 * name, is not a plan.
 */
using System.Globalization;

namespace ModManager.Core;

public static partial class PlanText
{
    private static StartPlan? ReadSearch(Func<string, IReadOnlyList<string>> value, List<IReadOnlyList<string>> nodes)
    {
        if (value("id") is not [var id, ..]
            || value("round") is not [var round, ..]
            || !int.TryParse(round, NumberStyles.Integer, CultureInfo.InvariantCulture, out var number)
            || nodes.Any(node => node.Count < 3))
        {
            return null;
        }

        // Write puts each node as guid, file, name, then its hard dependencies.
        return new StartPlan.Search(id, number, value("original"), value("kept"), value("suspects"), value("off"),
            value("keptWorks") is ["1", ..],
            nodes.Select(node => new PluginNode(node[0], node[2], node[1], node.Skip(3).ToList())).ToList())
        {
            IsArmed = value("armed") is ["1", ..],
        };
    }
}
