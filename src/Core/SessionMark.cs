/*
 * Writes a session mark as line-based text through PlanText, parses it back, and picks which mods
 * a mark should list as having raised errors.
 */
namespace ModManager.Core;

// Marks whether a session closed cleanly, which round it belonged to, and which mods
// reported errors during it.
public sealed record SessionMark(bool IsClosed, string? Round, IReadOnlyList<string> ErrorMods)
{
    private const int MaxErrorMods = 3;

    /// <summary>
    /// Starts a mark for a session in progress: not closed, with no error mods yet.
    /// </summary>
    public static SessionMark Running(string round) => new(false, round, Array.Empty<string>());

    public string ToText()
    {
        var lines = new List<string> { IsClosed ? "closed" : "running" };
        // A null round writes no round line, so Parse then gives a null Round.
        if (Round is not null)
        {
            lines.Add("round " + PlanText.Escape(Round));
        }
        // Writes one error line per mod, in list order.
        lines.AddRange(ErrorMods.Select(guid => "error " + PlanText.Escape(guid)));
        // Every line ends with a newline, including the last.
        return string.Join("\n", lines) + "\n";
    }

    // A first line that is neither "closed" nor "running", or that carries fields, is not a mark.
    public static SessionMark? Parse(string text)
    {
        var lines = PlanText.Lines(text);
        if (lines.Count == 0 || lines[0].Key is not ("closed" or "running") || lines[0].Values.Count > 0)
        {
            return null;
        }
        // Only the first field of the first round line is used.
        var round = lines.FirstOrDefault(line => line.Key == "round").Values?.FirstOrDefault();
        // Fields from all error lines are collected without a cap, so a parsed mark can list more
        // than three mods.
        var errors = lines.Where(line => line.Key == "error").SelectMany(line => line.Values).ToList();
        return new SessionMark(lines[0].Key == "closed", round, errors);
    }

    // The distinct owners of error-level problems, newest first, capped at MaxErrorMods.
    public static IReadOnlyList<string> ErrorModsOf(IEnumerable<Problem> newestFirst,
                                                    IReadOnlyList<ProblemOwner> owners)
        => newestFirst.Where(problem => problem.Level == ProblemLevel.Error)
                      .Select(problem => ProblemOwners.OwnerOf(problem, owners))
                      .OfType<string>()
                      .Distinct(StringComparer.Ordinal)
                      .Take(MaxErrorMods)
                      .ToList();
}
