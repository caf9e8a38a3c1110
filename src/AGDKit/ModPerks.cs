/*
 * Creates and registers mod perks through a fluent builder. ModPerks.New makes a fresh perk asset
 * of type T seeded from a donor perk, and ModPerks.Clone copies an existing perk asset. Both hand
 * the asset to a PerkBuilder, whose setters change the asset or a pending title and description
 * until Register names the asset and passes it to the mod context.
 */
using System.Linq;
using AGD.ModAPI;
using Game;
using UnityEngine;

namespace AGDKit
{
    /// <summary>
    /// Authoring perks: a PerkBuilder starts from a new perk seeded by a donor, or from a copy of
    /// an existing perk asset, fills in identity, and registers it under the mod's id.
    /// </summary>
    public static class ModPerks
    {
        public static PerkBuilder<T> New<T>(string id) where T : Perk
        {
            var perk = ScriptableObject.CreateInstance<T>();
            // Availability and chance modifier come from the "Extra Health" perk when it exists,
            // otherwise from the first non-null entry of Kit.Design.perks; First throws if there
            // is none.
            var donor = Kit.FindPerk("Extra Health") ?? Kit.Design.perks.First(x => x != null);
            perk.availability = donor.availability;
            perk.chanceModifier = donor.chanceModifier;
            perk.valueCategory = Perk.PerkValueCategory.Constant;
            perk.perkCategory = PerkCategory.Uncommon;
            return new PerkBuilder<T>(id, perk);
        }

        public static PerkBuilder<T> Clone<T>(string basePerkName, string id) where T : Perk
        {
            // The as-cast yields null both when no perk has that name and when the perk found is
            // not a T, so either case throws.
            var donor = Kit.FindPerk(basePerkName) as T;
            if (donor == null)
                throw new System.ArgumentException("No base perk '" + basePerkName + "' of type " + typeof(T).Name);
            var b = new PerkBuilder<T>(id, Object.Instantiate(donor));
            b.Perk.icon = donor.icon;
            return b;
        }
    }

    public class PerkBuilder<T> where T : Perk
    {
        public readonly string Id;
        public readonly T Perk;
        /// <summary>
        /// Kept on the builder, not on the asset, and handed over only by Register; the title
        /// defaults to the id and the description to empty.
        /// </summary>
        string _title, _desc;

        public PerkBuilder(string id, T perk)
        {
            Id = id;
            Perk = perk;
            _title = id;
            _desc = "";
        }

        public PerkBuilder<T> Title(string t) { _title = t; return this; }
        public PerkBuilder<T> Desc(string d) { _desc = d; return this; }
        public PerkBuilder<T> Value(Perk.PerkValueCategory v) { Perk.valueCategory = v; return this; }
        public PerkBuilder<T> Category(PerkCategory c) { Perk.perkCategory = c; return this; }
        public PerkBuilder<T> Chance(float c) { Perk.chanceModifier = c; return this; }
        public PerkBuilder<T> Consumable(bool c) { Perk.isConsumable = c; return this; }

        public PerkBuilder<T> Icon(string relative)
        {
            var s = Art.Sprite(relative);
            // A sprite that can't be loaded leaves the current icon in place.
            if (s != null)
                Perk.icon = s;
            return this;
        }

        public PerkBuilder<T> Icon(Sprite s) { Perk.icon = s; return this; }

        public PerkBuilder<T> IconFrom(string perkName, Color tint)
        {
            var donor = Kit.FindPerk(perkName);
            if (donor != null)
                Perk.icon = Art.Recolor(donor.icon, tint, "icon_" + Id);
            return this;
        }

        /// <summary>Edit the underlying asset directly.</summary>
        public PerkBuilder<T> Configure(System.Action<T> fn) { fn(Perk); return this; }

        public T Register()
        {
            // Register is meant to be the last call. It names the asset after the mod id and perk
            // id joined by an underscore, puts the perk back in the pool and passes the title and
            // description as they stand at that moment.
            Perk.name = Kit.ModId + "_" + Id;
            Perk.dontIncludeInPool = false;
            Kit.Context.RegisterPerk(Id, Perk, new ModPerkMetadata { Title = _title, Description = _desc });
            return Perk;
        }
    }
}
