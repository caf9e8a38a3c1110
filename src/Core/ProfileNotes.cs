/*
 * Holds the bilingual English and Chinese lines the profile screen shows. Fixed messages are
 * shared fields, and Saved, Deleted and Used build their lines from a profile name and counts.
 * Used turns the results of applying a profile into one sentence per language.
 */
namespace ModManager.Core;

/// <summary>
/// The lines the profile screen says, which more than one screen needs to get right.
/// </summary>
public static class ProfileNotes
{
    /// <summary>
    /// The count comes from ProfileShelf.MaxProfiles, so the message always matches the limit the
    /// shelf enforces.
    /// </summary>
    public static readonly BilingualText Full = new(
        "There are " + ProfileShelf.MaxProfiles + " profiles already. Delete one first.",
        "已有 " + ProfileShelf.MaxProfiles + " 个配置方案，请先删除一个。");

    public static readonly BilingualText Unreadable = new(
        "Could not read your saved profiles. Close any program that has profiles.txt "
            + "open and try again.",
        "无法读取已保存的配置方案。请关闭打开了 profiles.txt 的程序后重试。");

    /// <summary>
    /// For when the saved profiles could not be read and so nothing was changed.
    /// </summary>
    public static readonly BilingualText NotRead = new(
        "Could not read the saved profiles, so nothing was changed. Close any program that "
            + "has profiles.txt open and try again.",
        "无法读取已保存的配置方案，因此没有做任何更改。请关闭打开了 profiles.txt 的程序后"
            + "重试。");

    public static readonly BilingualText NotSaved = new(
        "Could not save the profiles. The log says why.",
        "无法保存配置方案，原因见日志。");

    public static readonly BilingualText TooBig = new(
        "This setup is too big for a profile, so it was not saved.",
        "这套配置太大，无法存为配置方案，因此没有保存。");

    /// <summary>
    /// isNew only picks the verb, so saving over an existing name reads "Replaced".
    /// </summary>
    public static BilingualText Saved(string name, bool isNew) =>
        new(
            (isNew ? "Saved" : "Replaced") + " the profile \"" + name + "\".",
            (isNew ? "已保存" : "已替换") + "配置方案「" + name + "」。");

    public static BilingualText Deleted(string name) =>
        new(
            "Deleted the profile \"" + name + "\".",
            "已删除配置方案「" + name + "」。");

    /// <summary>
    /// What using a profile turned on, installed and stopped, with a reason for anything it
    /// could not change.
    /// </summary>
    public static BilingualText Used(
        string name,
        int switched,
        int installs,
        int settings,
        IReadOnlyList<string> failed)
    {
        // The two lists are filled in step, so each clause appears in both languages or in
        // neither.
        var english = new List<string>();
        var chinese = new List<string>();

        // A zero count leaves its clause out. For example, Used("A", 2, 0, 1, []) gives "Used "A":
        // 2 mods turned on or off from the next start, 1 setting changed now."
        if (switched > 0)
        {
            english.Add(Count(switched, "mod", "mods") + " turned on or off from the next start");
            chinese.Add(switched + " 个模组从下次启动起开启或关闭");
        }
        if (installs > 0)
        {
            english.Add(Count(installs, "mod", "mods") + " installing for the next start");
            chinese.Add(installs + " 个模组正在安装，下次启动生效");
        }
        if (settings > 0)
        {
            english.Add(Count(settings, "setting", "settings") + " changed now");
            chinese.Add(settings + " 项设置已更改");
        }

        // When all three counts are zero, a single "nothing needed changing" clause stands in for
        // the list.
        var done = english.Count == 0 ? "nothing needed changing" : string.Join(", ", english);
        var line = "Used \"" + name + "\": " + done + ".";
        var lineChinese = "已使用「" + name + "」："
            + (chinese.Count == 0 ? "无需更改" : string.Join("，", chinese)) + "。";

        // Failed names follow as a separate sentence, even when nothing else changed. The Chinese
        // side joins them with the enumeration comma 、.
        if (failed.Count > 0)
        {
            line += " Could not change: " + string.Join(", ", failed) + ".";
            lineChinese += "无法更改：" + string.Join("、", failed) + "。";
        }

        return new BilingualText(line, lineChinese);
    }

    /// <summary>
    /// The singular form is used only for exactly one, so 1 gives "1 mod" and 2 gives "2 mods".
    /// </summary>
    private static string Count(int count, string one, string many) =>
        count + " " + (count == 1 ? one : many);
}
