/*
 * Stores each uninstalled mod as a recycle-bin entry, a folder of moved files plus a JSON note,
 * and builds the rows and messages the bin shows. ToJson writes the note, and FromJson reads it
 * back, refusing any note it cannot fully trust rather than repairing it. TrashEntry turns a read
 * entry into a display row. UninstallPrep looks for the uninstall marker in parsed settings or in
 * raw config text. TrashNotes builds every English and Chinese message in matching pairs, so the
 * two languages always report the same outcome.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;

namespace ModManager.Core;

/// <summary>
/// An uninstalled mod's slot in the recycle bin: the folder of its files, and the note that says what the mod was.
/// </summary>
public sealed record TrashItem(string Id, string Guid, string Name, string Version, DateTime TrashedUtc, IReadOnlyList<TrashFile> Files)
{
    /// <summary>The note's <c>schema</c> number; a note that does not say 1 is not a bin entry.</summary>
    public const int Schema = 1;
    /// <summary>
    /// IsPlainName refuses a stored file with this name, so a stored file can never overwrite the
    /// entry's own note.
    /// </summary>
    public const string FileName = "item.json";

    /// <summary>The mod itself: the one stored file that is not a settings file.</summary>
    public TrashFile Dll => Files.First(file => !file.IsSettings);
    /// <summary>
    /// Any file flagged as settings counts, so a note listing only the mod file reports no
    /// settings.
    /// </summary>
    public bool HasSettings => Files.Any(file => file.IsSettings);

    /// <summary>The folder's name: when, then which mod, so the folder sorts by age and shows what it is.</summary>
    public static string IdFor(string guid, DateTime utc) =>
        utc.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture) + "-" + BackupFolder.Name(guid);

    /// <summary>
    /// Writes every field FromJson reads back, with the time in round-trip "o" form so that
    /// FromJson's RoundtripKind parse keeps it as UTC.
    /// </summary>
    public string ToJson()
    {
        using var stream = new MemoryStream();
        // The inner using block disposes the writer, which flushes its buffer into the stream
        // before ToArray copies the bytes; reading the stream inside the block could return
        // partial JSON.
        using (var writer = new Utf8JsonWriter(stream, new JsonWriterOptions { Indented = true }))
        {
            writer.WriteStartObject();
            writer.WriteNumber("schema", Schema);
            writer.WriteString("guid", Guid);
            writer.WriteString("name", Name);
            writer.WriteString("version", Version);
            writer.WriteString("trashed", TrashedUtc.ToString("o", CultureInfo.InvariantCulture));
            writer.WriteStartArray("files");
            foreach (var file in Files)
            {
                writer.WriteStartObject();
                writer.WriteString("from", file.From);
                writer.WriteString("stored", file.Stored);
                writer.WriteBoolean("settings", file.IsSettings);
                writer.WriteEndObject();
            }
            writer.WriteEndArray();
            writer.WriteEndObject();
        }
        return Encoding.UTF8.GetString(stream.ToArray());
    }

    /// <summary>Reads a note, or returns <see langword="null"/> when it is not one. Anything that fails is refused rather than
    /// guessed at: a note that cannot say which file is the mod's own is no bin entry at all.</summary>
    public static TrashItem? FromJson(string id, string text)
    {
        try
        {
            using var document = JsonDocument.Parse(text);
            var root = document.RootElement;

            // Only schema 1 is accepted, so a note from any other schema is treated as no entry
            // rather than half-read.
            if (Json.IntOf(root, "schema") != Schema)
                return null;
            var guid = Json.StringOf(root, "guid");
            if (guid is null)
                return null;

            var files = new List<TrashFile>();
            foreach (var element in Json.ArrayOf(root, "files"))
            {
                var from = Json.StringOf(element, "from");
                var stored = Json.StringOf(element, "stored");
                // One bad file refuses the whole entry. Stored must be a bare name inside the
                // entry folder, so "..", "sub/x.dll" and "item.json" all fail, and From must be a
                // rooted path to restore to.
                if (from is null || stored is null || !IsPlainName(stored) || !Path.IsPathRooted(from))
                    return null;
                // Only a literal JSON true marks a settings file; a missing flag, or "true"
                // written as a string, makes the file count as the mod itself.
                files.Add(new TrashFile(from, stored, element.TryGetProperty("settings", out var flag)
                    && flag.ValueKind == JsonValueKind.True));
            }
            // Exactly one mod file is required, which keeps Dll's First call from throwing on any
            // item read here. Stored names must also be unique ignoring case, so "a.dll" and
            // "A.DLL" in one note refuse it, since they would collide in one folder on a
            // case-insensitive file system.
            if (files.Count(file => !file.IsSettings) != 1 || files.Select(file => file.Stored).Distinct(StringComparer.OrdinalIgnoreCase).Count() != files.Count)
                return null;

            // A missing or unreadable time becomes DateTime.MinValue instead of refusing the
            // entry; TrashEntry.Of shows that value as an empty string.
            var trashed = DateTime.TryParse(Json.StringOf(root, "trashed"), CultureInfo.InvariantCulture,
                DateTimeStyles.RoundtripKind, out var parsed) ? parsed.ToUniversalTime() : DateTime.MinValue;

            // A missing name falls back to the guid, and a missing version falls back to an empty
            // string, so only the schema, guid and files are mandatory.
            return new TrashItem(id, guid, Json.StringOf(root, "name") ?? guid, Json.StringOf(root, "version") ?? "",
                trashed, files);
        }
        catch (JsonException)
        {
            // Only JSON parse errors are turned into null here; any other exception propagates to
            // the caller.
            return null;
        }
    }

    /// <summary>A name the recycle bin can put straight under the entry's own folder: it cannot be the note, nor climb out of
    /// the folder by any path form.</summary>
    private static bool IsPlainName(string name) =>
        name != FileName && name.Trim('.').Length > 0 && name.IndexOfAny(new[] { '/', '\\', ':' }) < 0
        && Path.GetFileName(name) == name;
}

/// <summary>
/// From is the absolute path the file came from and is restored to, Stored is its bare name inside
/// the entry folder, and IsSettings tells a settings file from the mod's DLL.
/// </summary>
public sealed record TrashFile(string From, string Stored, bool IsSettings);

/// <summary>
/// One row of the recycle bin: what an entry says about itself, in a shape the list and its notes can share.
/// </summary>
public sealed record TrashEntry(string Id, string Name, string Version, string When, bool HasSettings, bool IsThisSession)
{
    /// <summary>
    /// The time is converted to local time only for display, with minutes precision and invariant
    /// digits; the stored time stays in UTC.
    /// </summary>
    public static TrashEntry Of(TrashItem item, bool isThisSession) => new(item.Id, item.Name, item.Version,
        item.TrashedUtc == DateTime.MinValue ? "" : item.TrashedUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture),
        item.HasSettings, isThisSession);
}

/// <summary>
/// The marker an uninstall leaves in the runtime's own config, found either among parsed settings or in a config file's text.
/// </summary>
public static class UninstallPrep
{
    public const string Section = "Uninstall";
    public const string Key = "UninstallPrep";

    /// <summary>
    /// Both names are compared exactly and case-sensitively.
    /// </summary>
    public static bool IsIn(IEnumerable<Setting> settings) =>
        settings.Any(setting => setting.Id.Section == Section && setting.Id.Key == Key);

    /// <summary>The same question asked of a config file's text.</summary>
    public static bool IsInConfig(string cfgText)
    {
        // Because the section starts empty, a key that appears before any header never counts.
        var section = "";
        // Trimming each piece also removes the '\r' left by CRLF line endings.
        foreach (var line in cfgText.Split('\n'))
        {
            var text = line.Trim();
            if (text.StartsWith("[", StringComparison.Ordinal) && text.EndsWith("]", StringComparison.Ordinal))
            {
                // A header such as "[ Uninstall ]" is trimmed to "Uninstall" and matches.
                section = text[1..^1].Trim();
                continue;
            }
            if (section != Section)
                continue;
            // Requiring equals > 0 skips lines with an empty key. Any value matches, since only
            // the key is checked, and a commented-out line such as "# UninstallPrep = 1" fails
            // because its key text includes the '#'.
            var equals = text.IndexOf('=');
            if (equals > 0 && text[..equals].Trim() == Key)
                return true;
        }
        return false;
    }
}

/// <summary>Every sentence shown about a recycle-bin action, in both languages, so the wording cannot drift between them.</summary>
public static class TrashNotes
{
    /// <summary>
    /// movedSettings wins over hasSettingsFile, so (true, true) says the settings file is in the
    /// trash, (false, true) says it is kept, and (false, false) says nothing about settings.
    /// </summary>
    public static BilingualText Uninstalled(bool hasSettingsFile, bool movedSettings, IReadOnlyList<string> alsoStops)
    {
        var english = "Uninstalled from the next start: its DLL is in the trash" +
            (movedSettings ? ", and so is its settings file." : hasSettingsFile ? ". Its settings file is kept." : ".") +
            " RESTORE puts it back.";
        var chinese = "下次启动时卸载：它的 DLL 已移到回收站" +
            (movedSettings ? "，它的设置文件也是。" : hasSettingsFile ? "。它的设置文件会保留。" : "。") +
            "「恢复」可以把它放回去。";
        return WithAlsoStops(english, chinese, alsoStops);
    }

    /// <summary>The DLL moved but its settings file could not, so the settings file stayed in the config folder.</summary>
    public static BilingualText UninstallPartial(IReadOnlyList<string> alsoStops) => WithAlsoStops(
        "Uninstalled from the next start: its DLL is in the trash, but its settings file could not be moved, so it stayed in the config folder. RESTORE puts the DLL back.",
        "下次启动时卸载：它的 DLL 已移到回收站，但它的设置文件无法移动，所以留在了配置文件夹里。「恢复」可以把 DLL 放回去。",
        alsoStops);

    /// <summary>
    /// The names of dependent mods are joined with ", " into both languages; an empty list returns
    /// the text unchanged.
    /// </summary>
    private static BilingualText WithAlsoStops(string english, string chinese, IReadOnlyList<string> alsoStops)
    {
        if (alsoStops.Count == 0)
            return new BilingualText(english, chinese);
        var names = string.Join(", ", alsoStops);
        return new BilingualText(english + " These need it and will not start either: " + names + ".",
            chinese + "以下模组需要它，也不会启动：" + names + "。");
    }

    public static BilingualText CannotUninstall() => new("This mod cannot be uninstalled here.", "无法在这里卸载这个模组。");
    public static BilingualText UninstallFailed(string reason) => new(
        "Could not move its files to the trash, so nothing changed: " + reason,
        "无法把它的文件移到回收站，所以没有任何变化：" + reason);
    /// <summary>
    /// isOn picks between wording for a returned mod and one still turned off, and isThisSession
    /// picks whether it takes effect now or from the next game start.
    /// </summary>
    public static BilingualText Restored(string name, bool isOn, bool isThisSession)
    {
        if (isOn)
            return isThisSession
                ? new BilingualText(name + " is back in the plugins folder, as if it had never been uninstalled.",
                    name + " 已放回插件文件夹，就像从未卸载过一样。")
                : new BilingualText(name + " is back in the plugins folder. It starts at the next game start.",
                    name + " 已放回插件文件夹，下次启动游戏时会运行。");
        return isThisSession
            ? new BilingualText(name + " is back, still turned off.", name + " 已放回，仍是关闭状态。")
            : new BilingualText(name + " is back, still turned off. It shows in the list from the next game start.",
                name + " 已放回，仍是关闭状态。下次启动游戏后会出现在列表里。");
    }

    public static BilingualText Gone() => new("That mod is no longer in the trash.", "这个模组已经不在回收站里了。");

    /// <summary>The restore refused to overwrite: something else already lives at the mod's path.</summary>
    public static BilingualText RestoreTaken(string path) => new(
        "Nothing was restored: a file is already at " + path + ". Remove one of the two copies first.",
        "没有恢复任何文件：" + path + " 已有一个文件。请先删除其中一份。");
    public static BilingualText RestoreFailed(string reason) => new(
        "Could not restore it, so nothing changed: " + reason,
        "无法恢复它，所以没有任何变化：" + reason);
    public static BilingualText RestorePartial(string reason) => new(
        "Only some of its files came back, and the rest are still in the trash. Try RESTORE again once no program has them open: " + reason,
        "只有部分文件放回了，其余的还在回收站里。等没有程序打开它们时再点「恢复」：" + reason);

    /// <summary>
    /// English switches between singular and plural while Chinese stays the same for every count.
    /// For example, (1, 0, empty) gives "Deleted 1 mod for good." and nothing more, since the kept
    /// and failed clauses appear only when non-zero.
    /// </summary>
    public static BilingualText Emptied(int deleted, int kept, IReadOnlyList<string> failed)
    {
        var english = new StringBuilder("Deleted " + deleted + (deleted == 1 ? " mod" : " mods") + " for good.");
        var chinese = new StringBuilder("已永久删除 " + deleted + " 个模组。");
        if (kept > 0)
        {
            english.Append(' ').Append(kept).Append(kept == 1 ? " mod uninstalled this session stays" : " mods uninstalled this session stay")
                .Append(" until the next start, so you can still restore ").Append(kept == 1 ? "it." : "them.");
            chinese.Append("这次卸载的 ").Append(kept).Append(" 个模组会留到下次启动，所以仍可以恢复。");
        }
        if (failed.Count > 0)
        {
            english.Append(" Could not delete: ").Append(string.Join(", ", failed)).Append('.');
            chinese.Append("无法删除：").Append(string.Join(", ", failed)).Append('。');
        }
        return new BilingualText(english.ToString(), chinese.ToString());
    }
}
