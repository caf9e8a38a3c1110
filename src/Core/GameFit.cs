/*
 * Builds a deterministic summary of a check of the game's DLLs against an assembly's references.
 * Of deduplicates and sorts names by ordinal comparison. It keeps at most MaxNames missing names
 * and MaxWrites write APIs.
 */
namespace ModManager.Core;

// What a game's own DLLs imply about a mod: how many references were checked and
// which of them are missing.
public sealed record GameFit(int Checked, int MissingCount, IReadOnlyList<string> Missing)
{
    /// <summary>
    /// Based on the full count, which stays true even when the Missing list has been cut short.
    /// </summary>
    public bool IsMissingAny => MissingCount > 0;

    // Caps on the names kept, which also bound the message.
    public const int MaxNames = 50;

    public const int MaxWrites = 2000;

    // Write APIs the game's code reaches, sorted and distinct so the verdict is deterministic.
    public IReadOnlyList<string> Writes { get; init; } = [];

    // Whether the assembly changes code itself.
    public bool ChangesCode { get; init; }

    public static GameFit Of(int checkedCount, IEnumerable<string> missing, IEnumerable<string>? writes = null,
        bool changesCode = false)
    {
        var sorted = Sorted(missing);
        // MissingCount counts every distinct missing name before the cap. For example, 60 distinct
        // missing names give a MissingCount of 60 but only 50 listed names.
        return new GameFit(checkedCount, sorted.Count, sorted.Take(MaxNames).ToList())
        {
            Writes = Sorted(writes ?? []).Take(MaxWrites).ToList(),
            ChangesCode = changesCode,
        };
    }

    private static List<string> Sorted(IEnumerable<string> names) =>
        names.Distinct(StringComparer.Ordinal).OrderBy(name => name, StringComparer.Ordinal).ToList();
}
