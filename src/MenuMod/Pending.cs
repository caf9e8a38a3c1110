using System;
using System.Collections.Generic;
using System.IO;
using AGD.Modding;
using Newtonsoft.Json.Linq;

namespace ModManager
{
    // Mods ticked on or off on the MODS page. The loader reads "enabled" from each mod.json when the game starts, so
    // the changes wait here until APPLY & QUIT writes them, and take effect at the next start.
    internal static class Pending
    {
        private static readonly Dictionary<string, KeyValuePair<DiscoveredMod, bool>> _queued
            = new Dictionary<string, KeyValuePair<DiscoveredMod, bool>>(StringComparer.Ordinal);

        public static int Count { get { return _queued.Count; } }
        public static bool IsQueued(DiscoveredMod m) { return _queued.ContainsKey(m.ModId); }
        public static bool Desired(DiscoveredMod m)
        {
            KeyValuePair<DiscoveredMod, bool> q;
            return _queued.TryGetValue(m.ModId, out q) ? q.Value : m.IsEnabled;
        }

        // Back to how the mod is now means nothing to change.
        public static void Set(DiscoveredMod m, bool on)
        {
            if (on == m.IsEnabled) _queued.Remove(m.ModId);
            else _queued[m.ModId] = new KeyValuePair<DiscoveredMod, bool>(m, on);
        }

        public static void Clear() { _queued.Clear(); }

        // Writes each queued change into its mod.json and empties the queue; the mods it could not write are returned,
        // for the player to change by hand.
        public static List<string> Apply()
        {
            var fail = new List<string>();
            foreach (var q in _queued.Values)
            {
                try
                {
                    string file = Path.Combine(q.Key.RootPath, "mod.json");
                    JObject j = JObject.Parse(File.ReadAllText(file));
                    j["enabled"] = q.Value;
                    File.WriteAllText(file, j.ToString());
                }
                catch (Exception e)
                {
                    AGDKit.Kit.Warn("mod.json of " + q.Key.ModId + ": " + e.Message);
                    fail.Add((q.Key.Name ?? q.Key.ModId) + ".");
                }
            }
            _queued.Clear();
            return fail;
        }
    }
}
