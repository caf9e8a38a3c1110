/*
 * Gathers everything the manager screen shows into one immutable record: the mods, problem lines,
 * language flag and open key, plus optional parts that callers fill through initializers or
 * with-expressions. Lists start empty and each check starts in its first state, so a view built
 * from the four positional values alone is complete.
 */
namespace ModManager.Core;

public sealed record ModsView(IReadOnlyList<ModEntry> Mods, IReadOnlyList<string> Problems, bool IsChinese, string OpenKey)
{
    public IReadOnlyList<ModEntry> Mods { get; init; } = Mods;
    public IReadOnlyList<string> Problems { get; init; } = Problems;
    public bool IsChinese { get; init; } = IsChinese;
    public string OpenKey { get; init; } = OpenKey;

    /// <summary>
    /// No default is given, so this stays null unless set.
    /// </summary>
    public string GameVersion { get; init; }
    public IReadOnlyList<ModProblem> OtherErrors { get; init; } = Array.Empty<ModProblem>();
    public int ErrorsNotKept { get; init; }
    public IReadOnlyList<TrashEntry> Trash { get; init; } = Array.Empty<TrashEntry>();
    public IReadOnlyList<HealthFinding> Health { get; init; } = Array.Empty<HealthFinding>();
    public IReadOnlyList<BrowseMod> Browse { get; init; } = Array.Empty<BrowseMod>();
    public BrowseFeed BrowseFeed { get; init; }
    public ProfilesView Profiles { get; init; } = ProfilesView.Empty;

    public IReadOnlyList<GameKeyBinding> GameKeys { get; init; } = Array.Empty<GameKeyBinding>();
    /// <summary>
    /// Data and code checks begin as waiting and checking, and no start plan is held until one is
    /// set.
    /// </summary>
    public DataCheck DataCheck { get; init; } = new DataCheck.Waiting();
    public CodeCheck CodeCheck { get; init; } = new CodeCheck.Checking();
    public PlanView StartPlan { get; init; } = new PlanView.None();
    public IReadOnlyList<string> PlanHolds { get; init; } = Array.Empty<string>();
    public IReadOnlyList<string> PlanFailed { get; init; } = Array.Empty<string>();
    public StartRefusal? PlanRefusal { get; init; }
    public IReadOnlyList<string> LastCrash { get; init; } = Array.Empty<string>();
}

public sealed record GameKeyBinding(string Action, string Key, string Label);
