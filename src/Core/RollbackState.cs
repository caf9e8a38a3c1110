/*
 * Represents rollback state as a closed set of records. The private constructor lets only the
 * nested records derive from it, so a switch over them covers every case.
 */
namespace ModManager.Core;

/// <summary>
/// Where a rollback to an earlier release stands. Pure data; <see cref="Rollback"/> reads it.
/// </summary>
public abstract record RollbackState
{
    private RollbackState()
    {
    }

    /// <summary>
    /// There is no rollback to offer or report. Both Rollback.UndoTo and Rollback.VersionToTry give
    /// null for it.
    /// </summary>
    public sealed record None : RollbackState;

    /// <summary>A rollback is there to be taken.</summary>
    public sealed record Available(string Version) : RollbackState;

    /// <summary>The last rollback, with the version it went back to.</summary>
    public sealed record Done(string Version) : RollbackState;

    /// <summary>The rollback itself went wrong, and said why.</summary>
    public sealed record Failed(string Version, string Reason) : RollbackState;
}
