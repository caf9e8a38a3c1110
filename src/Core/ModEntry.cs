using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>
/// Everything the manager knows about one plugin: what is on disk, what its
/// package says, the switch that decides whether it runs, and the facts read
/// over the whole set of installed mods.
///
/// The display name is the package's English name where present, otherwise Name.
///
/// The positional members are required; the rest default to the empty outcome,
/// so a consumer touching only the disk facts builds without setting them.
/// </summary>
public sealed record ModEntry(
    string Guid,
    string Name,
    string Version,
    string FileName,
    ModState State,
    ModInfo Info,
    ModSwitch Switch,
    UpdateState Update)
{
    /// <summary>
    /// The relations this mod declares to other mods. Empty when none were read.
    /// </summary>
    public IReadOnlyList<Relation> Relations { get; init; } = [];

    /// <summary>
    /// Which of the other mods link here. Empty when nothing links.
    /// </summary>
    public IReadOnlyList<Relation> Dependents { get; init; } = [];

    /// <summary>
    /// What is known about how this mod was installed.
    /// </summary>
    public InstallState Install { get; init; } = new InstallState.None();

    /// <summary>
    /// Whether and how the install can be undone.
    /// </summary>
    public RollbackState Rollback { get; init; } = new RollbackState.None();

    /// <summary>
    /// What the changelog says about the mod.
    /// </summary>
    public ChangelogState Changelog { get; init; } = new ChangelogState.None();

    /// <summary>
    /// Patch targets this mod shares with other installed mods. Empty when
    /// nothing overlaps.
    /// </summary>
    public IReadOnlyList<PatchOverlap> PatchOverlaps { get; init; } = [];

    /// <summary>
    /// Names this mod claims that another installed mod claims too. Empty when
    /// nothing clashes.
    /// </summary>
    public IReadOnlyList<ClaimOverlap> ClaimClashes { get; init; } = [];

    /// <summary>
    /// Game versions the mod says it supports. Empty when no list was filed.
    /// </summary>
    public IReadOnlyList<string> ListedGameVersions { get; init; } = [];

    /// <summary>
    /// True when the mod has not been marked as tested on the running game version.
    /// </summary>
    public bool IsUntestedOnGame { get; init; }

    /// <summary>
    /// Every problem this mod's install carries. Empty when the install is in order.
    /// </summary>
    public IReadOnlyList<ModProblem> Errors { get; init; } = [];

    /// <summary>
    /// Further facts about the mod that degrade nothing.
    /// </summary>
    public KnownFacts Known { get; init; } = KnownFacts.None;

    /// <summary>
    /// How well the mod fits the running game.
    /// </summary>
    public GameFit Fit { get; init; }

    /// <summary>
    /// Whether the mod offers to prepare its own uninstall.
    /// </summary>
    public bool OffersUninstallPrep { get; init; }

    /// <summary>
    /// The package's English name where present, otherwise Name.
    /// </summary>
    public string DisplayName => Info.Name?.English ?? Name;

    /// <summary>
    /// Whether the mod will be on at the next game start.
    /// </summary>
    public bool IsOnNextStart => Switch switch
    {
        ModSwitch.Allowed allowed => allowed.IsOnNextStart,
        ModSwitch.Held held => held.IsOnNextStart,
        ModSwitch.Locked => true,
        ModSwitch.Uninstalled => false,
        _ => State is not ModState.Off,
    };
}
