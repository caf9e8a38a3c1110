// Small working replacement for the ExiledToolkit sibling plug-in: world rules, settings that a
// world may keep its own value of. A mod registers its entries as rules; while a world is open the
// entry holds the world's value, and the global value comes back when the world closes or lets go.
// Values switched in and out for a world are not written to the .cfg file, which keeps the global;
// a change to an entry the open world keeps is that world's value.
using BepInEx.Configuration;

namespace ExiledToolkit;

public static class WorldRules
{
    private static readonly HashSet<ConfigEntryBase> Rules = new();
    private static readonly Dictionary<string, Dictionary<ConfigEntryBase, string>> Worlds = new();
    private static readonly Dictionary<ConfigEntryBase, string> Globals = new();
    private static string? _world;
    private static bool _quiet;

    static WorldRules() => ConfigFile.SavedValue = GlobalValue;

    public static bool InWorld => _world != null;

    public static void Register(ConfigEntryBase entry)
    {
        Rules.Add(entry);
        entry.ConfigFile.SettingChanged += (_, changed) =>
        {
            if (!_quiet && changed.ChangedSetting == entry && IsSetByWorld(entry)) Worlds[_world!][entry] = entry.GetSerializedValue();
        };
    }

    public static bool IsRule(ConfigEntryBase entry) => Rules.Contains(entry);
    public static bool IsSetByWorld(ConfigEntryBase entry) => _world != null && Worlds[_world].ContainsKey(entry);
    public static string? GlobalValue(ConfigEntryBase entry) => Globals.TryGetValue(entry, out var value) ? value : null;

    /// <summary>The game opened a world: its own values take over.</summary>
    public static void Open(string world)
    {
        Close();
        _world = world;
        if (!Worlds.ContainsKey(world)) Worlds[world] = new();
        foreach (var (entry, value) in Worlds[world]) Take(entry, value);
    }

    /// <summary>The game closed the world: the global values come back.</summary>
    public static void Close()
    {
        foreach (var entry in Globals.Keys.ToList()) GiveBack(entry);
        _world = null;
    }

    public static bool SetWorld(ConfigEntryBase entry, string value)
    {
        if (_world == null || !IsRule(entry)) return false;
        Worlds[_world][entry] = value;
        Take(entry, value);
        return true;
    }

    public static bool ClearWorld(ConfigEntryBase entry)
    {
        if (_world == null || !IsRule(entry)) return false;
        Worlds[_world].Remove(entry);
        GiveBack(entry);
        return true;
    }

    private static void Take(ConfigEntryBase entry, string value)
    {
        if (!Globals.ContainsKey(entry)) Globals[entry] = entry.GetSerializedValue();
        Quietly(entry, value);
    }

    private static void GiveBack(ConfigEntryBase entry)
    {
        if (Globals.Remove(entry, out var global)) Quietly(entry, global);
    }

    private static void Quietly(ConfigEntryBase entry, string value)
    {
        var saving = entry.ConfigFile.SaveOnConfigSet;
        (entry.ConfigFile.SaveOnConfigSet, _quiet) = (false, true);
        try { entry.SetSerializedValue(value); }
        finally { (entry.ConfigFile.SaveOnConfigSet, _quiet) = (saving, false); }
    }

    internal static void Reset() { Rules.Clear(); Worlds.Clear(); Globals.Clear(); _world = null; }
}
