// Small working replacement for the ExiledToolkit sibling plug-in: the settings a mod applies live
// (it watches the entry and reacts when it changes), as opposed to on the next start.
using BepInEx.Configuration;

namespace ExiledToolkit;

public static class LiveSettings
{
    private static readonly HashSet<ConfigEntryBase> Watched = new();

    /// <summary>Calls changed whenever the entry's value changes, and marks it as applied live.</summary>
    public static void Watch<T>(ConfigEntry<T> entry, Action<T> changed)
    {
        Watched.Add(entry);
        entry.SettingChanged += (_, _) => changed(entry.Value);
    }

    public static bool IsWatched(ConfigEntryBase entry) => Watched.Contains(entry);

    internal static void Reset() => Watched.Clear();
}
