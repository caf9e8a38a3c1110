/*
 * Builds a Profile from the live mod list. Of keeps every mod not marked Uninstalled, copies only
 * the changed, writable settings of loaded mods, and always sets CarriesSettings to true.
 * CleanName gives every profile a single-line name and is also used by ShareCode for names it
 * reads back.
 */
namespace ModManager.Core;

/// <summary>
///一份配置方案的全部内容：一个名字、一组模组，以及（可选的）这些模组的设置。
/// 这个类不碰硬盘：把一份方案写进文件、或者从文件里读出来，是 <see cref="ProfileStore" /> 的事。
///
/// 一份方案与游戏没有关系（可能没有任何一个模组与当前的游戏对得上），因此这里用的是记录下来的
/// 模组编号，而不是 <see cref="ModState" /> 的状态。
/// </summary>
public sealed record Profile(
    string Name,
    IReadOnlyList<ProfileMod> Mods,
    IReadOnlyList<ProfileSetting> Settings,
    bool CarriesSettings)
{
    /// <summary>
    /// 名字只取前 60 个字符。短口令在界面上一眼可辨；再长的名字无非是把整份路径挤成一长串，
    /// 反而遮住真正起区分作用的那部分。
    /// </summary>
    public const int MaxNameLength = 60;

    /// <summary>
    /// 把当前模组列表整份存成一份配置方案。
    ///
    /// 被删掉的模组不被记录：它没有东西可存，更不能在之后按照一份方案把它重新装回来。其余模组一律
    /// 记录，不论开启还是关闭：一份方案的全部意义就在于保存开关的状态。
    /// </summary>
    public static Profile Of(string name, IEnumerable<ModEntry> mods)
    {
        var saved = mods.Where(mod => mod.Switch is not ModSwitch.Uninstalled).ToList();

        // Only mods whose state is Loaded contribute settings; any other mod is still saved, but
        // with SettingsKnown set to false and no settings of its own.
        var settings = saved
            .SelectMany(mod => mod.State is ModState.Loaded loaded ? loaded.Settings : [])
            .Where(setting => setting.IsChanged && !setting.IsReadOnly)
            .Select(setting => new ProfileSetting(
                setting.Id.Guid, setting.Id.Section, setting.Id.Key, setting.Current))
            .ToList();

        return new Profile(
            Name: CleanName(name),
            Mods: saved.Select(mod => new ProfileMod(
                mod.Guid, mod.DisplayName, mod.Version, mod.IsOnNextStart, mod.State is ModState.Loaded))
                .ToList(),
            Settings: settings,
            CarriesSettings: true);
    }

    /// <summary>把名字清理成一行：去掉换行与制表符，截到 <see cref="MaxNameLength" /> 个字符，空名字换成默认名。</summary>
    public static string CleanName(string name)
    {
        // 换行和制表符都是排版问题，不是名字的一部分
        var spaced = string.Join(' ', (name ?? "").Split(['\r', '\n', '\t'], StringSplitOptions.RemoveEmptyEntries)).Trim();
        // Example: "My\r\nset\tA" becomes "My set A", and a 75-character name keeps its first 60
        // characters, minus any trailing space the cut exposes.
        if (spaced.Length > MaxNameLength) spaced = spaced[..MaxNameLength].TrimEnd();
        return spaced.Length == 0 ? "Profile" : spaced;
    }
}
