/*
 * Holds the closed set of launch plans, and the record that carries the chosen plan into startup
 * together with the last load, the player's answers and the crash state. The private constructor
 * means only the nested records can be plans.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace ModManager.Core;

/// <summary>
/// The launch decision for which mods load: start safely with some mods off, run a search round
/// over suspect mods, report the culprit that was found, or report that none was found.
/// </summary>
public abstract record StartPlan
{
    public sealed record Safe(IReadOnlyList<string> Off) : StartPlan;

    public sealed record Search(
        string Id,
        int Round,
        IReadOnlyList<string> Original,
        IReadOnlyList<string> Kept,
        IReadOnlyList<string> Suspects,
        IReadOnlyList<string> Off,
        bool KeptWorks,
        IReadOnlyList<PluginNode> Nodes)
        : StartPlan
    {
        public bool IsArmed { get; init; }

        /// <summary>
        /// Joins id and round with a slash, so Id "a" in round 3 gives "a/3".
        /// </summary>
        public string Token => $"{Id}/{Round}";

        /// <summary>
        /// True when every suspect is switched off; with 4 suspects and 4 off, this round is a
        /// test.
        /// </summary>
        public bool IsTest => Off.Count == Suspects.Count;

        /// <summary>
        /// A mod is on when kept, or when it is a suspect not listed in Off; any other id counts as
        /// off.
        /// </summary>
        public bool IsOn(string guid) => Kept.Contains(guid) || (Suspects.Contains(guid) && !Off.Contains(guid));
    }

    public sealed record Found(IReadOnlyList<string> Culprit, IReadOnlyList<string> AlsoOff) : StartPlan;

    /// <summary>A search that ended without a culprit.</summary>
    public sealed record NotFound : StartPlan;

    private StartPlan()
    {
    }
}

/// <summary>
/// Everything a launch begins with: the chosen plan, what the game loaded last time, what the player
/// last said, whether the round crashed, and the next first frame. Built by <see cref="CulpritSearch.AtLoad"/>.
/// </summary>
public sealed record StartRead(
    StartPlan Plan,
    string Loaded,
    string Answers,
    bool HasRoundCrashed,
    IReadOnlyList<string> LastCrash,
    bool IsPlanChanged,
    AtFirstFrame Then);
