/*
 * Defines a closed set of record types, one per step for reconciling installed mods with a saved
 * profile; records supply value equality and a printable ToString.
 */
namespace ModManager.Core;

public abstract record ProfileStep
{
    /// <summary>
    /// The private constructor lets only the nested records derive, so the set of step kinds stays
    /// fixed.
    /// </summary>
    private ProfileStep()
    {
    }

    public sealed record TurnOn(string Guid, string Name) : ProfileStep;

    public sealed record TurnOff(string Guid, string Name) : ProfileStep;

    public sealed record Install(string Guid, string Name) : ProfileStep
    {
        /// <summary>
        /// Each Install starts with its own InstallState.None unless State is given at
        /// initialization.
        /// </summary>
        public InstallState State { get; init; } = new InstallState.None();
    }

    public sealed record Missing(string Guid, string Name, int? NexusId) : ProfileStep;

    public sealed record Set(SettingId Id, string ModName, string Label, string From, string To) : ProfileStep;

    public sealed record SettingsWait(string Guid, string Name, int Count) : ProfileStep;

    public sealed record OtherVersion(
        string Guid,
        string Name,
        string Installed,
        string InProfile
    ) : ProfileStep;

    public sealed record StaysOn(string Guid, string Name) : ProfileStep;
}
