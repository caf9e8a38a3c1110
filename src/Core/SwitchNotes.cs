/*
 * Builds the English and Chinese messages shown after a mod is switched on or off, or after a
 * switch could not be made, with the English text first in each pair. Moved picks its message by
 * comparing the mod's state at this start with its state at the next start. The other methods each
 * return one fixed message, some filled in with a path or a reason.
 */
#nullable enable

using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>
/// The messages switching a mod on or off answers with, in English and Chinese.
/// </summary>
/// <remarks>
/// Kept apart from the file moving, so the words have nothing of the game in them.
/// </remarks>
public static class SwitchNotes
{
    /// <summary>
    /// The message one switch answers with.
    /// </summary>
    /// <param name="wasOnAtStart">Whether the mod was running when the game started.</param>
    /// <param name="isOnNextStart">Whether it will run at the next start.</param>
    /// <param name="alsoStops">The mods that need it and will not start either.</param>
    public static BilingualText Moved(
        bool wasOnAtStart, bool isOnNextStart, IReadOnlyList<string> alsoStops)
    {
        // When both states match, the switch was undone, for example by switching on and then off
        // again, so nothing changes.
        if (wasOnAtStart == isOnNextStart)
        {
            // This message is chosen whenever the two states match, whichever way the mod was set.
            return new BilingualText(
                "Back as it was: nothing changes at the next start.",
                "已恢复原样：下次启动时不会有变化。");
        }
        // Reaching here, the states differ, so true means the mod was off at start and is now set
        // to run.
        if (isOnNextStart)
        {
            // The mod starts only after a restart, so the message asks the player to restart the
            // game.
            return new BilingualText(
                "On from the next start. Restart the game to use it.",
                "下次启动时开启。重启游戏后即可使用。");
        }
        // The mod is being switched off, and no other mod depends on it.
        if (alsoStops.Count == 0)
        {
            // Only this mod stops, so the message says just that its settings file is kept.
            return new BilingualText(
                "Off from the next start. Its settings file is kept.",
                "下次启动时关闭。它的设置文件会保留。");
        }
        // The dependent mods are joined with ", ", so ["A", "B"] gives "A, B".
        var names = string.Join(", ", alsoStops);
        // Both messages name every mod in alsoStops, in the order they were given.
        return new BilingualText(
            $"Off from the next start. Its settings file is kept. These need it and will not start either: {names}.",
            $"下次启动时关闭。它的设置文件会保留。以下模组需要它，也不会启动：{names}。");
    }

    /// <summary>
    /// The message for a switch while the startup plan is moving the mod's file.
    /// </summary>
    public static BilingualText HeldByStartPlan()
        => new(
            "SAFE START or FIND THE PROBLEM MOD is moving this mod's file between starts. Press STOP at the bottom of the screen first.",
            "「安全启动」或「查找问题模组」正在每次启动之间移动这个模组的文件。请先按界面底部的「停止」。");

    /// <summary>
    /// The message for a switch that would have landed on a file already there, nothing having been moved.
    /// </summary>
    /// <param name="path">The file already there.</param>
    public static BilingualText TargetTaken(string path)
        => new($"Nothing was moved: a file is already at {path}. Remove one of the two copies first.",
            $"没有移动任何文件：{path} 已有一个文件。请先删除其中一份。");

    /// <summary>
    /// The message for a switch whose move failed, nothing having been moved.
    /// </summary>
    /// <param name="reason">What the move threw.</param>
    public static BilingualText MoveFailed(string reason)
        => new($"Could not move its DLL, so nothing changed: {reason}",
            $"无法移动它的 DLL，所以没有任何变化：{reason}");

    /// <summary>
    /// The message for a mod that cannot be switched here.
    /// </summary>
    public static BilingualText CannotSwitch()
        => new("This mod cannot be turned on or off here.", "无法在这里开启或关闭这个模组。");
}
