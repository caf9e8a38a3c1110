/*
 * Builds one paste-ready request from a mod name and two constant links, the same ask in two
 * paragraphs, one per language. The same name always gives the same text.
 */
namespace ModManager.Core;

/// <summary>The request asking a modder to add Mod Manager support to their mod: add the kit, zip a release, and the mod appears in the manager. One message in two languages, so a modder sees the same ask wherever it is shown. Pure.</summary>
public static class AskAuthor
{
    /// <summary>
    /// Both links are interpolated into each language's paragraph, so changing a constant changes
    /// both.
    /// </summary>
    public const string KitUrl = "https://modkit.example/SurvivalLog-ModKit";
    public const string ModManagerUrl = "https://www.nexusmods.com/survivallog/mods/73";

    /// <summary>The two-language ask for the mod named, ready to paste wherever its modder will read it.</summary>
    public static string Message(string modName) => $"Hi! Could you add Mod Manager support to {modName}? Then players can install it and get its updates from the in-game Mods screen, without a manual download. It takes a few lines in the project file and a release zip on GitHub. The steps are here: {KitUrl} (Mod Manager: {ModManagerUrl}). Thank you for the mod!\n\n你好！能否为「{modName}」加入 Mod Manager 支持？这样玩家就能在游戏内的模组界面里安装和更新它，不用手动下载。只需要在项目文件里加几行，并在 GitHub 上发布一个 zip。步骤见：{KitUrl}（Mod Manager：{ModManagerUrl}）。感谢制作这个模组！";
}
