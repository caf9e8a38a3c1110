namespace ModManager.Core;

/// <summary>What using one profile would do, worked out before anything changes.</summary>
public sealed record ProfileCheck(
    Profile Profile,
    bool IsPasted,
    IReadOnlyList<ProfileStep> Steps);
