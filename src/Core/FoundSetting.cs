namespace ModManager.Core;

/// <summary>One key from one mod's .cfg, and what the manager can tell about it: its description, kind, default and current values, and its hints.</summary>
/// <remarks>
///  <see cref="Section"/> and <see cref="Key"/> are the .cfg's own. Qualified by
///  <see cref="SettingId.Guid"/> everywhere a setting is identified (<see cref="SettingId.ToString"/>),
///  because the bare pair is shared across mods.
/// </remarks>
public sealed record FoundSetting(
    string Section,
    string Key,
    string? Description,
    SettingKind Kind,
    string? Default,
    string? Current,
    Hints Hints,
    ApplyMode Apply = ApplyMode.Unknown)
{
    /// <summary>The setting's world state; <c>null</c> when none is attached.</summary>
    public WorldState? World { get; init; }

    /// <summary>What the .cfg's header comment answers for this setting.</summary>
    public ModAnswer Answer { get; init; } = ModAnswer.None;
}

/// <summary>Whether a setting is set for the world, and its global value.</summary>
public sealed record WorldState(bool IsSet, string? Global);
