/*
 * Moves patched files into a mod folder and puts backed-up files back, with every disk action
 * going through IFileMoves. Replace and Restore share one three-phase shape and record each
 * finished step in three lists. If a phase fails, the shared Undo walks those lists in reverse
 * phase order. Replace then rethrows the failure, while Restore returns it as
 * RollbackState.Failed.
 */
namespace ModManager.Core;

// Applying and restoring a patch change at the level of named files. Every move goes
// through the disk abstraction, so the ordering below can be tested without touching
// the real game.
public static class FileSwap
{
    // Applying one change in place of its files, without ever holding the only copy
    // half-written.
    //
    // Ordering:
    //   1. Every replacement is written beside its target, to "<target>.new". A failure
    //      here has touched nothing that was there before.
    //   2. Each existing original is moved into the backup folder under its own path
    //      relative to the mod folder.
    //   3. Each replacement is moved into place.
    //
    // A crash anywhere leaves either the original untouched (crash in 1), or the original
    // saved in the backup folder and the replacement fully written (crash in 2 or 3).
    public static void Replace(IFileMoves disk, IReadOnlyList<string> targets, Action<string, string> writeNew,
        string modFolder, string backup)
    {
        var temporaries = new List<string>();
        var movedAway = new List<FileStep>();
        var placed = new List<string>();
        try
        {
            foreach (var target in targets)
            {
                var temporary = target + ".new";
                disk.MakeFolderFor(target);
                // Recorded before writing, so a half-written temporary left by a throwing writeNew
                // is still deleted by Undo.
                temporaries.Add(temporary);
                writeNew(target, temporary);
            }

            // Only a target that already exists has an original to save. For example, with mod
            // folder /m, target /m/a/b.dll and backup /bk, the original goes to /bk/a/b.dll.
            foreach (var target in targets.Where(disk.Exists))
            {
                var saved = Path.Combine(backup, Path.GetRelativePath(modFolder, target));
                disk.MakeFolderFor(saved);
                // A file already at the backup path is deleted, so the move cannot collide with
                // it.
                if (disk.Exists(saved)) disk.Delete(saved);
                disk.Move(target, saved);
                // Stored as (saved, target), so Undo's Move(From, To) returns the original to its
                // target.
                movedAway.Add(new FileStep(saved, target));
            }

            foreach (var target in targets)
            {
                // Assumes writeNew wrote its content to the temporary path it was given, target
                // plus ".new".
                disk.Move(target + ".new", target);
                placed.Add(target);
            }
        }
        catch
        {
            // Each step reverses only what it recorded, then the failure goes on.
            Undo(disk, placed, movedAway, temporaries);
            throw;
        }
    }

    // Restoring preserved files. Every preserved file is first copied beside its target,
    // then the replacements are moved out of the way, then each copy is moved into place.
    // A failure undoes what this call did and is reported as a failed state.
    public static RollbackState Restore(IFileMoves disk, RollbackSteps steps, string version)
    {
        var temporaries = new List<string>();
        var movedAway = new List<FileStep>();
        var placed = new List<string>();
        try
        {
            // The preserved files are copied rather than moved, so they stay where they are
            // whether the restore succeeds or fails.
            foreach (var backOut in steps.CopyBack)
            {
                disk.MakeFolderFor(backOut.To);
                var temporary = backOut.To + ".rollback";
                temporaries.Add(temporary);
                disk.Copy(backOut.From, temporary);
            }

            // Only a replacement that is still there is moved.
            foreach (var current in steps.SetAside.Where(step => disk.Exists(step.From)))
            {
                disk.MakeFolderFor(current.To);
                // Anything already at the set-aside destination is deleted first, so the move does
                // not collide with it.
                if (disk.Exists(current.To)) disk.Delete(current.To);
                disk.Move(current.From, current.To);
                // Stored reversed, so Undo can move the replacement back to where it was.
                movedAway.Add(new FileStep(current.To, current.From));
            }

            foreach (var backOut in steps.CopyBack)
            {
                disk.Move(backOut.To + ".rollback", backOut.To);
                placed.Add(backOut.To);
            }
        }
        catch (Exception ex)
        {
            // Each step reverses only what it recorded.
            Undo(disk, placed, movedAway, temporaries);
            // Only the exception's message is kept; the version is passed through unchanged.
            return new RollbackState.Failed(version, ex.Message);
        }

        return new RollbackState.Done(version);
    }

    // Placed files are deleted, moved files go back where they came from, and leftover
    // temporaries are deleted. Nothing here touches a file the call did not touch itself.
    private static void Undo(IFileMoves disk, IEnumerable<string> placed, IEnumerable<FileStep> movedAway,
        IEnumerable<string> temporaries)
    {
        // Placed files are deleted first, so the next loop can move the set-aside files back into
        // those now-free paths.
        foreach (var target in placed) TryRun(() => disk.Delete(target));
        foreach (var step in movedAway) TryRun(() => disk.Move(step.From, step.To));
        // Temporaries already moved into place no longer exist under their temporary name and are
        // skipped.
        foreach (var temporary in temporaries.Where(disk.Exists)) TryRun(() => disk.Delete(temporary));
    }

    /// <summary>
    /// Every exception is swallowed, so Undo always runs to its end and the caller sees only the
    /// original failure.
    /// </summary>
    private static void TryRun(Action action)
    {
        try
        {
            action();
        }
        catch
        {
            // Best effort: one failed step must not stop the others.
        }
    }
}
