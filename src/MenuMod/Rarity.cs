using System;
using System.Collections.Generic;
using System.Linq;
using AGDKit;

namespace ModManager
{
    // One weight per weapon: how often a deal offers it, 0 = never. A mod's own weapons ("<modId>_<name>") go under
    // the mod, the rest under the base game; the values reach the game through the shared "agd.options" record.
    internal static class Rarity
    {
        public static void AddFor(string modId, List<OptionDef> defs)
        {
            foreach (var it in Items().Where(i => i.name.StartsWith(modId + "_", StringComparison.OrdinalIgnoreCase)))
                Add(modId, it, it.name.Substring(modId.Length + 1), defs);
        }

        public static void AddBase(List<OptionDef> defs)
        {
            var mods = AGD.Modding.LocalModProvider.Mods ?? new List<AGD.Modding.DiscoveredMod>();
            foreach (var it in Items().Where(i => !defs.Any(d => d.Rarity == RarityKind.Item && d.Id == "rarity." + i.name)
                                                  && !mods.Any(m => i.name.StartsWith(m.ModId + "_", StringComparison.OrdinalIgnoreCase))))
                Add("base-game", it, it.name, defs);
        }

        private static IEnumerable<Items.Item> Items()
        {
            return Kit.Design == null ? Enumerable.Empty<Items.Item>() : Kit.Design.itemList.Where(i => i != null).ToList();
        }

        private static void Add(string modId, Items.Item it, string shortName, List<OptionDef> defs)
        {
            defs.Add(new OptionDef
            {
                ModId = modId, Id = "rarity." + it.name, Label = shortName.Replace('_', ' '), Group = "Rarity",
                Kind = OptKind.Number, Min = 0, Max = 5, Step = 0.5, Default = 1, Suffix = "x",
                Rarity = RarityKind.Item, Icon = it.icon, GroupNote = "How often a deal offers each weapon: 1x as the game does, never at 0.",
            });
        }
    }
}
