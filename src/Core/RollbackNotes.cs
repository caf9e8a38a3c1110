/*
 * Builds the English and Chinese note for a failed undo, with the same version and reason in both.
 */
namespace ModManager.Core;

/// <summary>
/// The note shown when going back from a rollback could not be done.
/// </summary>
public static class RollbackNotes
{
    public static BilingualText UndoFailed(string version, string reason)
        => new(
            $"Could not go back to {version}: {reason}. The rollback still stands.",
            $"无法回到 {version}：{reason}。退回仍然有效。");
}
