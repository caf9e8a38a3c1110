namespace ModManager.Core;

/// <summary>
/// The words of the notification shown when mods have an update, in English and Chinese.
/// </summary>
public static class UpdateToast
{
    /// <summary>The notification's words for the number of mods with an update.</summary>
    public static BilingualText Text(int count) => count == 1
        ? new BilingualText("1 mod has an update. Click to see it.", "1 个模组有更新。点击查看。")
        : new BilingualText($"{count} mods have updates. Click to see them.", $"{count} 个模组有更新。点击查看。");
}
