/*
 * Plans a rollback as two lists of file moves without touching the disk. It refuses the aside
 * folder as a backup, a backup without the plugin file, and any path that leaves the mod's folder.
 * Only then does it pair each file with where it is set aside or restored. On refusal Steps is
 * null and Blocked says why; on success Blocked is null.
 */
namespace ModManager.Core;

/// <summary>Moving one file: where it is and where it goes. <see cref="From"/> is what
/// gets put in place of <see cref="To"/>.</summary>
public sealed record FileStep(string From, string To);

/// <summary>
/// The steps of a rollback: first the files of the mod's folder are set aside, then the
/// backup's files are copied back into the mod's folder.
/// </summary>
public sealed record RollbackSteps(
    IReadOnlyList<FileStep> SetAside,
    IReadOnlyList<FileStep> CopyBack);

/// <summary>Plans the file moves of a rollback.</summary>
public static class RollbackPlan
{
    /// <summary>
    /// The steps of taking the backup's place, or why the backup cannot be used.
    /// <paramref name="modFolder"/> is the mod's folder, <paramref name="dllFileName"/> its
    /// plugin file, and <paramref name="backupFiles"/> and <paramref name="installedFiles"/>
    /// hold the files of the backup and of the mod's folder as paths relative to their folders.
    /// </summary>
    public static (RollbackSteps? Steps, string? Blocked) For(string modFolder,
        string dllFileName, string backupFolder, IReadOnlyList<string> backupFiles,
        IReadOnlyList<string> installedFiles, string asideFolder)
    {
        // The full path of the mod's folder is the base that each relative path is joined to, so
        // the outside check below compares absolute paths.
        var folder = Path.GetFullPath(modFolder);

        // Full paths are compared so that the same folder written two ways is still caught, and
        // case is ignored.
        if (string.Equals(Path.GetFullPath(backupFolder), Path.GetFullPath(asideFolder),
                StringComparison.OrdinalIgnoreCase))
        {
            return (null, "the backup is the version installed now");
        }

        // A backup without the plugin file cannot be put back.
        if (!backupFiles.Any(file => string.Equals(file, dllFileName, StringComparison.OrdinalIgnoreCase)))
        {
            return (null, "the backup does not hold " + dllFileName);
        }

        // Every path has to stay inside the mod's folder.
        var relatives = backupFiles.Concat(installedFiles)
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();
        // A relative such as "..\other.dll" resolves beyond the mod's folder. The first path for
        // which ZipPlan.IsBelow is false blocks the whole plan before any step is built.
        var outside = relatives.FirstOrDefault(relative
            => !ZipPlan.IsBelow(folder, Path.GetFullPath(Path.Combine(folder, relative))));
        if (outside != null)
        {
            return (null, "a file would land outside the mod's folder: " + outside);
        }

        // Aside paths keep each file's relative layout under asideFolder. Only the backup's files
        // are copied back into the mod's folder.
        var steps = new RollbackSteps(
            relatives.Select(relative => new FileStep(
                Path.Combine(folder, relative), Path.Combine(asideFolder, relative))).ToList(),
            backupFiles.Select(relative => new FileStep(
                Path.Combine(backupFolder, relative), Path.Combine(folder, relative))).ToList());
        return (steps, null);
    }
}
