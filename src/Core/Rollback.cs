/*
 * Derives rollback decisions from the backup folder names, the running version, the install state
 * and the last RollbackState. Every method works only from its arguments and keeps no state, so
 * the methods can be called in any order.
 */
namespace ModManager.Core;

/// <summary>
/// Which version a rollback goes back to, and how a rollback's state relates to the running
/// version.
/// </summary>
public static class Rollback
{
    /// <summary>
    /// The version a rollback should go back to: null while installing; the backup of the
    /// running version once installed; otherwise the newest backup older than the running
    /// version. null when there is nothing that can be gone back to.
    /// </summary>
    public static string? Target(IReadOnlyList<string> backupVersions, string runningVersion,
        InstallState install)
    {
        if (install is InstallState.Installing)
        {
            return null;
        }

        if (install is InstallState.Installed)
        {
            // A backup matches by folder name or by an equal parsed release. If several match, the
            // first in list order wins, and the result is null when none matches.
            return backupVersions.FirstOrDefault(
                name => BackupFolder.IsSameVersion(name, runningVersion));
        }

        // When the running version does not parse, no backup can be judged older than it, so
        // nothing is offered.
        var installed = ReleaseVersion.Parse(runningVersion);
        if (installed == null)
        {
            return null;
        }

        // Example: running version 1.4 with backups named 1.2, 1.3 and 1.5, all of which parse.
        // 1.5 is dropped as not older, 1.3 and 1.2 are sorted newest first, and "1.3" is chosen.
        var older = backupVersions.Select(name => (name, Release: ReleaseVersion.Parse(name)))
            .Where(backup => backup.Release != null && backup.Release.CompareTo(installed) < 0)
            .OrderByDescending(backup => backup.Release);

        // The backup's folder name is returned as it stands, not the parsed release, so the result
        // can name the folder directly.
        return older.Select(backup => backup.name).FirstOrDefault();
    }

    /// <summary>The version on disk: the installed release's tag once installed; otherwise the
    /// version a finished rollback went back to, or else the running version.</summary>
    public static string OnDisk(InstallState install, RollbackState rollback, string runningVersion)
        => install is InstallState.Installed installed ? installed.Tag
            : rollback is RollbackState.Done rollbackDone ? rollbackDone.Version
            : runningVersion;

    /// <summary>
    /// Whether a finished rollback went back to the running version.
    /// </summary>
    public static bool IsBackToRunning(RollbackState rollback, string runningVersion)
        => rollback is RollbackState.Done done && BackupFolder.IsSameVersion(done.Version, runningVersion);

    /// <summary>
    /// The version to flip a finished rollback back to: null when no rollback was taken, or when
    /// it went back to the running version itself.
    /// </summary>
    public static string? UndoTo(RollbackState rollback, string runningVersion)
        => rollback is not RollbackState.Done || IsBackToRunning(rollback, runningVersion)
            ? null : runningVersion;

    /// <summary>
    /// The version a rollback that is available or has failed would go back to; null otherwise.
    /// </summary>
    public static string? VersionToTry(RollbackState state)
        => state is RollbackState.Available available ? available.Version
            : state is RollbackState.Failed failed ? failed.Version
            : null;
}
