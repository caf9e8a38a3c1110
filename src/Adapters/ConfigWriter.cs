/*
 * Writes one setting's new value through its BepInEx entry and config file, saving the file unless
 * the config saves on set. Every failure becomes a SettingNote marked bad with one fixed
 * two-language message, while the log gets the specific reason.
 */
using BepInEx.Configuration;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
///   Sets a setting's value through BepInEx, the same way a player
///   editing the config file gets it. Returns what went wrong, to show
///   on the row, or null when the value is set.
/// </summary>
internal static class ConfigWriter
{
    internal static SettingNote? Write(
        PluginCatalog catalog, Setting setting, string value, Action<string> log)
    {
        ConfigEntryBase? entry = catalog.EntryOf(setting.Id);
        ConfigFile? config = catalog.ConfigOf(setting.Id.Guid);
        if (entry is null || config is null)
            return Failed(setting, "the setting is gone", log);

        // Kept so that a rejected value can be told apart from an accepted one afterwards, and so
        // the log can show the change.
        string before = entry.GetSerializedValue();
        try
        {
            entry.SetSerializedValue(value);
            /*
              A config with SaveOnConfigSet already wrote the file when
              the value changed.
            */
            if (!config.SaveOnConfigSet) config.Save();
        }
        catch (Exception error)
        {
            return Failed(setting, error.Message, log);
        }

        /*
          A value BepInEx did not accept leaves nothing changed.
        */
        if (value != before && entry.GetSerializedValue() == before)
            return Failed(setting, $"BepInEx did not take the value \"{value}\"", log);

        // Logs the value the entry serializes now, which is what BepInEx stored and not
        // necessarily the text that was passed in.
        log($"set {setting.Id} from {before} to {entry.GetSerializedValue()}");
        return null;
    }

    /// <summary>
    /// All failures share the same row message; only the log line carries the reason.
    /// </summary>
    private static SettingNote Failed(SettingId id, string reason, Action<string> log)
    {
        log($"could not set {id}: {reason}");
        return new SettingNote(id, IsWarning: true, NotSaved);
    }

    private static SettingNote Failed(Setting setting, string reason, Action<string> log) =>
        Failed(setting.Id, reason, log);

    private static readonly BilingualText NotSaved = new(
        "Could not save this value. The log has the reason.",
        "无法保存此值，原因见日志。");
}
