/*
 * Sends the settings tab's per-world reads and changes for a config entry on to
 * ExiledToolkit.WorldRules. It keeps no fields, so every answer comes fresh from there.
 */
using BepInEx.Configuration;
using ModManager.Core;

namespace ModManager.Adapters;

// The tab's one way into ExiledToolkit's in-this-world setting operations. The tab goes through here and
// never reaches into ExiledToolkit itself.
internal static class WorldAccess
{
    // Where this entry stands in this world: the value the game has picked here and whether a choice was
    // made for this exact world, or null when no world is open or the entry is not a world rule.
    public static WorldState StateOf(ConfigEntryBase entry)
    {
        // Both checks pass before any lookup, so the calls below only see a rule entry while a
        // world is open.
        if (!ExiledToolkit.WorldRules.InWorld || !ExiledToolkit.WorldRules.IsRule(entry))
            return null;
        // A null GlobalValue falls back to the entry's own serialized value.
        return new WorldState(ExiledToolkit.WorldRules.IsSetByWorld(entry),
            ExiledToolkit.WorldRules.GlobalValue(entry) ?? entry.GetSerializedValue());
    }

    /// <summary>
    /// Saves the entry's current serialized value for this world and returns SetWorld's answer.
    /// </summary>
    public static bool KeepForWorld(ConfigEntryBase entry)
        => ExiledToolkit.WorldRules.SetWorld(entry, entry.GetSerializedValue());

    /// <summary>
    /// Passes no value, unlike KeepForWorld, and returns ClearWorld's answer.
    /// </summary>
    public static bool UseGlobal(ConfigEntryBase entry)
        => ExiledToolkit.WorldRules.ClearWorld(entry);
}
