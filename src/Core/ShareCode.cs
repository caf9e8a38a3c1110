/*
 * Turns a Profile into a prefixed, packed text code and reads such text back. Write emits one
 * tab-separated record per line and hands the body to ShareCodec.Pack. Read lets ShareCodec.Unpack
 * check the prefix, sizes and integrity, then Lines parses the records, checks them against the
 * closing count and the hard limits, and drops duplicates. Text that is not a code is retried as a
 * plain mod list by ModList, which yields a profile without settings.
 */
using System.Text;
using System.Text.RegularExpressions;
using ExiledToolkit.Kit;

namespace ModManager.Core;

/// <summary>
/// 把一份配置方案变成一段可以交换的字符串，再把这段字符串还原回来。
/// <code>SLMM1-</code> 打头的是方案代码（含各模组的设置）；没有这个标记的，按 <c>COPY MOD LIST</c>
/// 复制出来的纯文本模组列表来读。最终的打包与拆包见
/// <see cref="ExiledToolkit.Kit.ShareCodec" />。
///
/// 方案代码解开之后，是逐行、用制表符分隔的文本：
/// <code>
/// n⇥名字
/// m⇥模组编号⇥模组名⇥版本⇥开關(1/0)⇥设置是否记录(1/0)
/// s⇥模组编号⇥小节⇥名称⇥值
/// e⇥记录总数
/// </code>
/// </summary>
public static class ShareCode
{
    /// <summary>代码最前面的标记。日后格式有变时，改这里，并升级版本号，旧版就会明白地拒绝。</summary>
    public const string Prefix = "SLMM1-";

    /// <summary>一段粘贴文本最长多少字，再长的内容直接拒绝。</summary>
    public const int MaxCodeLength = 200_000;
    /// <summary>拆开前的字符数只是近似估算，用解压后的字节数再兜一道底。</summary>
    public const int MaxUnpackedBytes = 1_000_000;
    /// <summary>一份方案里登记的模组与设置记录均有上限——恶意构造的超长方案无从取得。</summary>
    public const int MaxMods = 1000;
    public const int MaxSettings = 10000;

    /// <summary>把一份方案写成一段可以交换的字符串。只会被本类解读，无需再考虑文件格式。</summary>
    public static string Write(Profile profile)
    {
        var body = new StringBuilder();
        body.Append("n\t").Append(ShareCodec.EscapeField(profile.Name)).Append('\n');
        foreach (var mod in profile.Mods)
            body.Append("m\t").Append(ShareCodec.EscapeField(mod.Guid)).Append('\t')
                .Append(ShareCodec.EscapeField(mod.Name)).Append('\t')
                .Append(ShareCodec.EscapeField(mod.Version)).Append('\t')
                .Append(mod.IsOn ? '1' : '0').Append('\t')
                .Append(mod.SettingsKnown ? '1' : '0').Append('\n');
        foreach (var setting in profile.Settings)
            body.Append("s\t").Append(ShareCodec.EscapeField(setting.Guid)).Append('\t')
                .Append(ShareCodec.EscapeField(setting.Section)).Append('\t')
                .Append(ShareCodec.EscapeField(setting.Key)).Append('\t')
                .Append(ShareCodec.EscapeField(setting.Value)).Append('\n');
        // The total counts mods plus settings but not the name line; Lines rejects the code unless
        // it reads back the same number of well-formed records.
        body.Append("e\t").Append(profile.Mods.Count + profile.Settings.Count).Append('\n');

        return ShareCodec.Pack(Prefix, body.ToString());
    }

    /// <summary>
    /// 把一段粘贴进来的文本读成方案。两种来源都收：方案代码，以及「完整状态」里那段
    /// <c>COPY MOD LIST</c> 复制出来的纯文本模组列表。
    ///
    /// 读不出可用的方案时，返回一个双语提示。
    /// </summary>
    public static (Profile? Profile, BilingualText? Problem) Read(string pasted)
    {
        var (body, outcome) = ShareCodec.Unpack(pasted, Prefix, MaxCodeLength, MaxUnpackedBytes);
        switch (outcome)
        {
            case ShareProblem.Empty: return (null, Problems.Empty);
            case ShareProblem.NotACode:
                // 不是方案代码：试读它是不是那份纯文本模组列表
                var fromText = ModList.Read(pasted);
                return fromText is not null ? (fromText, null) : (null, Problems.NotACode);
            case ShareProblem.Corrupt: return (null, Problems.Broken);
            // Any other reported problem is shown as oversized input; only a null outcome falls
            // through to parsing the body.
            case not null: return (null, Problems.TooBig);
        }
        return Lines(body ?? "");
    }

    /// <summary>逐行拆开方案代码里的各种记录；对不上记录数、或与硬上限不符，就整体拒绝。</summary>
    private static (Profile? profile, BilingualText? problem) Lines(string text)
    {
        string? name = null;
        int? expected = null;
        var mods = new List<ProfileMod>();
        var settings = new List<ProfileSetting>();

        // The body ends with a newline, so the last piece is empty; like any unknown tag, it
        // matches no case and is skipped.
        foreach (var line in text.Split('\n'))
        {
            // Splitting happens before UnescapeField, so a field's unescaped content can never
            // cause a further split.
            var fields = line.Split('\t').Select(ShareCodec.UnescapeField).ToArray();
            // A record with the wrong field count, a bad switch value or an empty mod id is
            // skipped here. It then drops out of the total, so the count check below rejects the
            // whole code. A repeated n or e line overwrites the earlier one.
            switch (fields[0])
            {
                case "n" when fields.Length == 2:
                    name = fields[1];
                    break;

                case "m" when fields.Length == 6
                              && fields[4] is "0" or "1"
                              && fields[1].Length > 0:
                    mods.Add(new ProfileMod(fields[1], fields[2], fields[3],
                        IsOn: fields[4] == "1", SettingsKnown: fields[5] == "1"));
                    break;

                case "s" when fields.Length == 5 && fields[1].Length > 0:
                    settings.Add(new ProfileSetting(fields[1], fields[2], fields[3], fields[4]));
                    break;

                case "e" when fields.Length == 2 && int.TryParse(fields[1], out var n):
                    expected = n;
                    break;
            }

            // The limits are checked after every line, so an oversized code stops at the 1001st
            // mod or 10001st setting instead of being read to the end.
            if (mods.Count > MaxMods || settings.Count > MaxSettings)
                return (null, Problems.TooBig);
        }

        // Example: two m lines and three s lines need e⇥5. A missing name line, or a missing or
        // unparsable e line, also fails this check.
        if (name is null || expected != mods.Count + settings.Count)
            return (null, Problems.Broken);

        // 同一编号登记两次、或同一设置登记两次，只留下先出现的那一条。
        var distinctMods = mods.GroupBy(mod => mod.Guid, StringComparer.Ordinal).Select(group => group.First()).ToList();
        var distinctSettings = settings.GroupBy(setting => setting.Id).Select(group => group.First()).ToList();

        return (new Profile(Profile.CleanName(name), distinctMods, distinctSettings, CarriesSettings: true), null);
    }

    /// <summary>读不出可用方案时给使用者看的提示（已经做过双语处理）。</summary>
    public static class Problems
    {
        public static readonly BilingualText
            Empty = new("Paste a profile code or a mod list first.",
                "请先粘贴配置方案代码或模组列表。"),
            NotACode = new("This is not a profile code or a list from COPY MOD LIST.",
                "这不是配置方案代码，也不是「复制模组列表」复制的列表。"),
            Broken = new("The code is cut off or changed. Copy it again from where it was shared.",
                "代码不完整或已被改动。请从分享处重新复制。"),
            TooBig = new("This is far bigger than any profile, so it was not read.",
                "内容远大于任何配置方案，因此没有读取。");
    }

    /// <summary>「复制模组列表」那份纯文本的读法。</summary>
    private static class ModList
    {
        /// <summary>模组列表里的一行：名称、版本、编号、这次运行的状态，以及（可选的）下次启动时的开关。</summary>
        private static readonly Regex Line = new(
            @"^- (.+) (\S+) \(([^,\s()]+), [^()]+\): (running|failed to load|off)(, (?:on|off|uninstalled) from the next start)?\s*$",
            RegexOptions.CultureInvariant);

        /// <summary>来源游戏的版本，用来给新方案起一个答得出处的名字。</summary>
        private static readonly Regex Game = new(@"^Survival Log (\d\S*)", RegexOptions.CultureInvariant);

        /// <summary>取出纯文本列表里写明的模组。一条声明都没有，就表示读不出来。</summary>
        public static Profile? Read(string text)
        {
            var mods = new List<ProfileMod>();
            var game = "";
            // inList turns on at a line starting with "Mods (" and turns off at the first later
            // line that does not start with a dash and space; a later header turns it on again.
            var inList = false;

            foreach (var raw in text.Split('\n'))
            {
                var line = raw.TrimEnd('\r').Trim();
                // The game version is searched for on every line, inside the list or not, and the
                // last match names the profile.
                var lead = Game.Match(line);
                if (lead.Success) game = lead.Groups[1].Value;

                if (line.StartsWith("Mods (", StringComparison.Ordinal))
                {
                    inList = true;                      // 之后以“- ”打头的行就是这次运行的模组列表
                    continue;
                }
                if (!inList) continue;

                var match = Line.Match(line);
                switch (match.Success)
                {
                    case false when !line.StartsWith("- ", StringComparison.Ordinal):
                        inList = false;                 // 模组行之后紧接着的段落无关，不去理会
                        break;
                    case false:
                        // “- ”打头、却不是任何一条模组的声明——不理，列表继续
                        break;
                }
                if (!match.Success) continue;

                // Group 5 is the optional next-start note. When present it decides the switch;
                // otherwise only a mod that is off this run counts as off. Example: "running, off
                // from the next start" gives off, while "failed to load" with no note gives on.
                var note = match.Groups[5].Value;
                var on = note.Length > 0 ? note.Contains(", on from") : match.Groups[4].Value != "off";
                if (note.Contains("uninstalled")) continue;     // 下次启动时就被删掉的模组不记录
                if (mods.Count >= MaxMods)
                    // 恶意构造的超长文本，读取到这里就停；返回空，由 ShareCode.Read 统一回报读不出
                    return null;
                // A repeated id keeps the name, version and switch from its first line, and only
                // kept mods count toward MaxMods.
                if (mods.All(have => have.Guid != match.Groups[3].Value))
                    mods.Add(new ProfileMod(match.Groups[3].Value, match.Groups[1].Value,
                        match.Groups[2].Value, on, SettingsKnown: true));
            }

            // Returning null here makes ShareCode.Read report NotACode.
            if (mods.Count == 0) return null;
            return new Profile(
                Profile.CleanName(game.Length > 0 ? "Mod list (Survival Log " + game + ")" : "Mod list"),
                mods, [], CarriesSettings: false);
        }
    }
}
