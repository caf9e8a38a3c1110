using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using AGDKit;
using UnityEngine;

namespace ModManager
{
    // What the base game and each mod add to the design data. A mod's own items and perks are named
    // "<modId>_<name>" (AGDKit names them so); everything else is the game's own.
    internal static class ModContent
    {
        public class PerkEntry
        {
            public string Title;
            public Sprite Icon;
            public Game.Perk Perk;
        }

        public static IEnumerable<PerkEntry> VanillaPerks()
        {
            return Perks().Where(p => Owner(p.name) == null).Select(p => new PerkEntry { Title = PrettyBase(p.name), Icon = p.icon, Perk = p });
        }

        public static IEnumerable<PerkEntry> PerksOf(string modId)
        {
            return Perks().Where(p => Owns(modId, p.name))
                          .Select(p => new PerkEntry { Title = Pretty(p.name.Substring(modId.Length + 1)), Icon = p.icon, Perk = p });
        }

        public static IEnumerable<Items.Item> VanillaItems() { return Items().Where(i => Owner(i.name) == null); }
        public static IEnumerable<Items.Item> ItemsOf(string modId) { return Items().Where(i => Owns(modId, i.name)); }

        // A mod's own short name as a player reads it: "big_crate" / "BigCrate" -> "big crate" / "Big Crate".
        public static string Pretty(string name)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < name.Length; i++)
            {
                char c = name[i];
                if (i > 0 && char.IsUpper(c) && char.IsLower(name[i - 1])) sb.Append(' ');
                sb.Append(c == '_' ? ' ' : c);
            }
            return sb.ToString().Trim();
        }

        // The game's own asset names are mostly readable already ("Extra Health").
        public static string PrettyBase(string name) { return name.IndexOf(' ') >= 0 ? name.Trim() : Pretty(name); }

        private static IEnumerable<Game.Perk> Perks()
        {
            return Kit.Design == null ? Enumerable.Empty<Game.Perk>() : Kit.Design.perks.Where(p => p != null).ToList();
        }

        private static IEnumerable<Items.Item> Items()
        {
            return Kit.Design == null ? Enumerable.Empty<Items.Item>() : Kit.Design.itemList.Where(i => i != null).ToList();
        }

        private static bool Owns(string modId, string name)
        {
            return name.StartsWith(modId + "_", StringComparison.OrdinalIgnoreCase);
        }

        private static string Owner(string name)
        {
            var mods = AGD.Modding.LocalModProvider.Mods ?? new List<AGD.Modding.DiscoveredMod>();
            return mods.Where(m => m != null && !string.IsNullOrEmpty(m.ModId) && Owns(m.ModId, name)).Select(m => m.ModId).FirstOrDefault();
        }
    }
}
