using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using AGDKit;
using Newtonsoft.Json.Linq;
using UnityEngine;

namespace ModManager
{
    // Which perk cards sit in which tier (the game's perk categories, Common ... Mythic), kept in the mod's data
    // folder across starts and written onto the perks' category, an unsorted card dealt as Common. The tiers of
    // the one who hosts count: they travel with the host's GAME option values (Options.HostValues), and while in
    // another's lobby the host's tiers are in force and yours are locked.
    internal static class PerkTiers
    {
        public static readonly string[] Names = { "Common", "Uncommon", "Rare", "Epic", "Legendary", "Mythic" };
        public static readonly Color[] Colors =
        {
            new Color(0.62f, 0.62f, 0.64f), new Color(0.30f, 0.66f, 0.36f), new Color(0.27f, 0.52f, 0.86f),
            new Color(0.62f, 0.36f, 0.84f), new Color(0.93f, 0.60f, 0.16f), new Color(0.86f, 0.22f, 0.30f),
        };
        public static readonly double[] Weights = { 40, 25, 16, 10, 6, 3 };   // a deal's odds per tier
        public static int Count { get { return Names.Length; } }

        private const string Prefix = "perk-tier.";
        private static readonly Dictionary<string, int> _own = new Dictionary<string, int>(StringComparer.Ordinal);
        private static readonly Dictionary<Game.Perk, Game.PerkCategory> _orig = new Dictionary<Game.Perk, Game.PerkCategory>();
        private static Dictionary<string, string> _seen;
        private static bool _loaded;

        public static bool Available { get { return _loaded && Kit.Design != null; } }
        public static bool Locked { get { return Options.FromHost; } }
        private static string FilePath { get { return Path.Combine(Kit.DataDir, "perk-tiers.json"); } }

        public static bool Sorted(string key) { return Of(key) >= 0; }

        // The tier in force for a perk, -1 = unsorted.
        public static int Of(string key)
        {
            Dictionary<string, string> host = Options.Remote;
            string v;
            int t;
            if (host != null) return host.TryGetValue(Prefix + key, out v) && int.TryParse(v, out t) ? t : -1;
            return _own.TryGetValue(key, out t) ? t : -1;
        }

        public static void Set(string key, int tier)
        {
            if (Locked) return;
            if (tier < 0) _own.Remove(key); else _own[key] = tier;
            Save();
            Apply();
        }

        public static void Reset(string key) { Set(key, -1); }

        // This player's tiers as lobby values.
        public static IEnumerable<KeyValuePair<string, string>> HostValues()
        {
            return _own.Select(kv => new KeyValuePair<string, string>(Prefix + kv.Key, kv.Value.ToString(CultureInfo.InvariantCulture)));
        }

        public static void Load()
        {
            _own.Clear();
            try
            {
                if (File.Exists(FilePath))
                    foreach (var p in JObject.Parse(File.ReadAllText(FilePath)).Properties()) _own[p.Name] = (int)p.Value;
            }
            catch (Exception e) { Kit.Warn("saved perk tiers unreadable, all unsorted: " + e.Message); }
            _loaded = true;
            _seen = Options.Remote;
            Apply();
        }

        // Every frame: follows entering, leaving and the updates of a host's lobby.
        public static void Tick()
        {
            if (Options.Remote == _seen) return;
            _seen = Options.Remote;
            Apply();
        }

        private static void Apply()
        {
            if (Kit.Design == null) return;
            foreach (Game.Perk p in Kit.Design.perks.Where(p => p != null))
            {
                if (!_orig.ContainsKey(p)) _orig[p] = p.perkCategory;
                p.perkCategory = (Game.PerkCategory)Math.Max(0, Of(p.name));
            }
        }

        // The game's own categories back.
        public static void Unload()
        {
            foreach (var kv in _orig) if (kv.Key != null) kv.Key.perkCategory = kv.Value;
            _orig.Clear();
            _own.Clear();
            _loaded = false;
            _seen = null;
        }

        private static void Save()
        {
            try
            {
                var o = new JObject();
                foreach (var kv in _own.OrderBy(k => k.Key, StringComparer.Ordinal)) o[kv.Key] = kv.Value;
                File.WriteAllText(FilePath, o.ToString());
            }
            catch (Exception e) { Kit.Warn("could not save perk tiers: " + e.Message); }
        }
    }
}
