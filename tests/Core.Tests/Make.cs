/*
 * Builds mods and settings with defaults, so each test states only what matters to it.
 */
namespace Core.Tests;

/// Hand-made mods and settings for the tests.
static class Make
{
    /// <summary>
    /// By default a mod is loaded with no settings, switched on, not checked for updates, named by
    /// its GUID, with the file GUID.dll.
    /// </summary>
    public static ModEntry Mod(string guid, ModState? state = null, ModSwitch? on = null, string version = "1.0", string? name = null) =>
        new(guid, name ?? guid, version, guid + ".dll", state ?? new ModState.Loaded([]), ModInfo.None,
            on ?? new ModSwitch.Allowed(true, []), new UpdateState.NotChecked());

    /// <summary>
    /// The setting sits in the General section with an empty description, and current fills both of
    /// the last two values.
    /// </summary>
    public static Setting Setting(string guid, string key, string @default, string current, SettingKind? kind = null, bool readOnly = false) =>
        new(new SettingId(guid, "General", key), key, new Description("", ""), kind ?? new SettingKind.Text(), @default, current, current, readOnly);

    public static ModState Loaded(params Setting[] settings) => new ModState.Loaded(settings);
}
