/*
 * Collects option definitions from each enabled mod's options.json, keeps the player's own values
 * in a saved JSON file, and works out one effective value per option, with a lobby host's values
 * replacing host-scope ones. Load builds the definitions and reads the saved values, then Publish
 * derives the effective map, shares it through the AppDomain with a version counter, and pushes
 * changed values that carry a "set" hook into game objects through StatHook. StatHook writes
 * fields by reflection and remembers each field's first-seen value, so multiply works from it and
 * RestoreAll can put it back. OptionsNet broadcasts the host's non-default host-scope values as a
 * key=value text blob and hands received blobs to Options.SetRemote. Edits are saved after a short
 * delay through Tick, or at Unload.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using UnityEngine;

namespace ModManager
{
    // A mod's own "Options" page.
    // Every mod that ships an options.json (declared in its manifest) gets a
    // section of its own: no switch to flick, no field to open.
    //
    // A value is yours alone in a singleplayer game. In a lobby the host's
    // values win, and every player's client applies the same ones, so no
    // client ever patches a game the others do not have. Only a value the
    // manifest marks as mine alone (scope = "local": a cursor radius, a
    // toast size) can differ between two players.
    internal class OptionDef
    {
        /// <summary>
        /// ParseFile skips an option whose Id is empty or already taken within its mod; Group is ""
        /// when the file gives none.
        /// </summary>
        public string ModId, Id, Label, Info, Group;
        public OptKind Kind;
        /// <summary>
        /// Min, Step and Default are read only for the Number kind; a Step of 0 means Clean clamps
        /// without snapping.
        /// </summary>
        public double Min, Step, Default;
        public double Max = 1.0;
        /// <summary>
        /// DefaultOn serves Toggle and DefaultIndex serves Choice; ParseFile never stores a
        /// negative index.
        /// </summary>
        public bool DefaultOn;
        public int DefaultIndex;
        public string[] Choices = new string[0];

        /// <summary>
        /// Publish replaces this option's value with the host's only while Host is true, and
        /// ParseFile sets it false only for scope "local".
        /// </summary>
        public bool Host = true;            // one copy per lobby, false = every player for himself
        /// <summary>
        /// Item and Field are either both set by a validated hook or both null; Publish calls
        /// StatHook only when Item is not null.
        /// </summary>
        public string Item, Field;          // optional game-state hook
        /// <summary>
        /// With Multiply set, StatHook writes the captured original field value times the option
        /// value instead of the value itself.
        /// </summary>
        public bool Multiply;
        public string Prefix = "", Suffix = ""; // what the game shows, e.g. "$" before, "%" after

        // Rarity of a group: GroupNote under the header ("+10% luck"),
        // Rarity: the colour it is drawn in (common..mythic), Icon: its art
        // from the pack. Any part may be left out.
        public string GroupNote;
        public RarityKind Rarity;
        public Sprite Icon;

        private string _key;
        /// <summary>
        /// Built on first read and then cached, so ModId "m" and Id "speed" give "m.speed"; this
        /// key indexes the saved file, the local, effective and remote maps, and the lobby blob.
        /// </summary>
        public string Key { get { return _key ?? (_key = ModId + "." + Id); } }

        /// <summary>
        /// Canonical text of the default; cleaned values are compared with it as strings, so it
        /// must use the same spelling as Clean, and a Choice index past the end falls back to the
        /// last choice (index 5 of three choices gives Choices[2]).
        /// </summary>
        public string DefaultText
        {
            get
            {
                if (Kind == OptKind.Toggle) return DefaultOn ? "true" : "false";
                if (Kind == OptKind.Choice)
                    return Choices.Length == 0 ? "" : Choices[Math.Min(DefaultIndex, Choices.Length - 1)];
                return Fmt(Default);
            }
        }
        /// <summary>
        /// Invariant culture with at most four decimals and no trailing zeros: 0.5 gives "0.5", 2.0
        /// gives "2", 1.23456 gives "1.2346"; every number passes through here so string
        /// comparisons agree.
        /// </summary>
        public static string Fmt(double v) { return v.ToString("0.####", CultureInfo.InvariantCulture); }
    }

    internal static class Options
    {
        private static readonly List<OptionDef> _defs = new List<OptionDef>();
        /// <summary>
        /// Holds only values that differ from the default, because SetOwn removes a default;
        /// entries are kept raw and cleaned each time Own reads them.
        /// </summary>
        private static readonly Dictionary<string, string> _local = new Dictionary<string, string>(StringComparer.Ordinal);   // what you chose
        /// <summary>
        /// Publish keeps exactly one entry per defined option here, and this same dictionary
        /// instance is what the AppDomain data exposes to other mods.
        /// </summary>
        private static readonly Dictionary<string, string> _effective = new Dictionary<string, string>(StringComparer.Ordinal);// what counts
        /// <summary>
        /// Null outside someone else's lobby; an empty map means the host keeps every host-scope
        /// option at its default.
        /// </summary>
        private static Dictionary<string, string> _remote;     // the host's values while in his lobby
        private static int _version;
        /// <summary>
        /// _loaded keeps Save from writing an empty map over the file before Load has read it;
        /// _dirty marks edits not yet written.
        /// </summary>
        private static bool _loaded, _dirty;
        /// <summary>
        /// Each edit moves this deadline forward, so a burst of edits ends in a single write once
        /// Tick sees the deadline pass.
        /// </summary>
        private static float _saveAt;

        public static List<OptionDef> Defs { get { return _defs; } }
        public static bool FromHost { get { return _remote != null; } }
        public static Dictionary<string, string> Remote { get { return _remote; } }   // the host's lobby values, or null
        public static int Version { get { return _version; } }   // bumped when the effective values change

        private static string FilePath { get { return Path.Combine(AGDKit.Kit.DataDir, "options.json"); } }

        public static IEnumerable<OptionDef> For(string modId) { return _defs.Where(d => d.ModId == modId); }

        // ------------------------------------------------------------------
        // Discovery: every enabled installed mod with an options.json.

        public static void Load()
        {
            // Rebuilds every definition from scratch; within one mod a repeated id is rejected
            // because its Key already sits in _defs.
            _defs.Clear();
            foreach (var m in AGD.Modding.LocalModProvider.Mods ?? new List<AGD.Modding.DiscoveredMod>())
            {
                // Mods without an id, invalid ones and disabled ones contribute nothing, not even
                // rarity settings.
                if (m == null || string.IsNullOrEmpty(m.ModId) || !m.IsValid || !m.IsEnabled) continue;
                string file = Path.Combine(m.RootPath, "options.json");
                // Stays true when the mod has no options.json or its file cannot be parsed as
                // JSON, so only an explicit "rarity": false turns rarity off.
                bool rarity = true;
                if (File.Exists(file))
                {
                    // A failure in one mod's file is logged and loading goes on; options that file
                    // added before the failure stay defined.
                    try { ParseFile(m.ModId, file, out rarity); }
                    catch (Exception e) { AGDKit.Kit.Warn("options.json of " + m.ModId + ": " + e.Message); }
                }
                // This mod's own rarity settings, whether it ships an options.json or not
                if (rarity) AGDKit.Kit.Try("rarity of " + m.ModId, () => Rarity.AddFor(m.ModId, _defs));
            }
            // The base game's own items, after every mod's so an item that is
            // also a mod's own keeps that one
            AGDKit.Kit.Try("rarity of the base game", () => Rarity.AddBase(_defs));

            // Saved values come back as strings, booleans spelled "true"/"false" to match what
            // Clean accepts; keys of options no longer defined are kept and written back by Save.
            _local.Clear();
            try
            {
                if (File.Exists(FilePath))
                    foreach (var p in JObject.Parse(File.ReadAllText(FilePath)).Properties())
                        _local[p.Name] = p.Value.Type == JTokenType.Boolean
                            ? ((bool)p.Value ? "true" : "false")
                            : Convert.ToString(p.Value, CultureInfo.InvariantCulture);
            }
            catch (Exception e) { AGDKit.Kit.Warn("saved options unreadable, using defaults: " + e.Message); }

            // Set before publishing so a Save triggered later is allowed; Publish(true) marks the
            // initial load, where hooks at their default are not applied.
            _loaded = true;
            Publish(true);
            AGDKit.Kit.Log(_defs.Count + " option(s) from " + _defs.Select(d => d.ModId).Distinct().Count() + " mod(s)");
        }

        private static void ParseFile(string modId, string file, out bool rarity)
        {
            var root = JObject.Parse(File.ReadAllText(file));
            // A missing "rarity" means true; only an explicit false turns it off.
            rarity = root["rarity"] == null || (bool)root["rarity"];
            var arr = root["options"] as JArray;
            if (arr == null) return;
            foreach (var o in arr.OfType<JObject>())
            {
                var d = new OptionDef { ModId = modId };
                d.Id = (string)o["id"];
                if (string.IsNullOrEmpty(d.Id) || _defs.Any(x => x.Key == modId + "." + d.Id))
                { AGDKit.Kit.Warn(modId + ": option without a unique id skipped"); continue; }
                d.Label = (string)o["label"] ?? d.Id;
                d.Info = (string)o["info"];
                d.Group = (string)o["group"] ?? "";
                d.Suffix = (string)o["unit"] ?? "";
                // Any scope other than "local", including none at all, makes the option
                // host-scope.
                d.Host = ((string)o["scope"] ?? "game") != "local";
                // An unknown or missing type is treated as a number.
                string type = ((string)o["type"] ?? "number").ToLowerInvariant();
                if (type == "toggle" || type == "bool")
                {
                    d.Kind = OptKind.Toggle;
                    // A missing default leaves the toggle off.
                    d.DefaultOn = o["default"] != null && (bool)o["default"];
                }
                else if (type == "choice")
                {
                    d.Kind = OptKind.Choice;
                    var ca = o["choices"] as JArray;
                    d.Choices = ca != null ? ca.Select(c => (string)c).ToArray() : new string[0];
                    if (d.Choices.Length == 0)
                    { AGDKit.Kit.Warn(modId + "." + d.Id + ": choice without choices skipped"); continue; }
                    string def = (string)o["default"];
                    // A default that is absent or not among the choices gives IndexOf -1, so the
                    // first choice becomes the default.
                    d.DefaultIndex = Math.Max(0, Array.IndexOf(d.Choices, def));
                }
                else
                {
                    d.Kind = OptKind.Number;
                    // Missing bounds default to 0..1, a missing step to 0 (no snapping), and a
                    // missing default to Min.
                    d.Min = o["min"] != null ? (double)o["min"] : 0;
                    d.Max = o["max"] != null ? (double)o["max"] : 1;
                    d.Step = o["step"] != null ? (double)o["step"] : 0;
                    d.Default = o["default"] != null ? (double)o["default"] : d.Min;
                }
                string fld = (string)o["set"];
                if (!string.IsNullOrEmpty(fld))
                {
                    d.Item = (string)o["item"];
                    d.Field = fld;
                    // Any mode other than "multiply" writes the value directly.
                    d.Multiply = ((string)o["mode"] ?? "set").ToLowerInvariant() == "multiply";
                    // The hook needs an item, a dot with at least one character before it
                    // ("Item.speedModifier" passes, ".speed" does not), and a non-choice kind; a
                    // rejected hook leaves a plain option.
                    if (string.IsNullOrEmpty(d.Item) || fld.IndexOf('.') < 1 || d.Kind == OptKind.Choice)
                    { AGDKit.Kit.Warn(modId + "." + d.Id + ": a stat hook needs \"item\", \"set\":\"Component.field\" and a number or toggle"); d.Item = d.Field = null; }
                }
                _defs.Add(d);
            }
        }

        // ------------------------------------------------------------------
        // Values.

        public static string Own(OptionDef d)
        {
            string v;
            // Stored values are cleaned on every read, so a hand-edited or out-of-range entry is
            // snapped and clamped; an option with nothing stored reads as its default.
            return _local.TryGetValue(d.Key, out v) ? Clean(d, v) : d.DefaultText;
        }
        public static string Effective(OptionDef d)
        {
            string v;
            // Falls back to the default for an option that Publish has not yet covered.
            return _effective.TryGetValue(d.Key, out v) ? v : d.DefaultText;
        }
        public static bool IsDefault(OptionDef d) { return Own(d) == d.DefaultText; }

        private static string Clean(OptionDef d, string raw)
        {
            // Anything but the exact text "true" counts as false.
            if (d.Kind == OptKind.Toggle) return raw == "true" ? "true" : "false";
            if (d.Kind == OptKind.Choice)
                return d.Choices.Contains(raw) ? raw : d.DefaultText;
            double v;
            if (!double.TryParse(raw, NumberStyles.Float, CultureInfo.InvariantCulture, out v)) return d.DefaultText;
            // Snaps relative to Min, then clamps, with banker's rounding on ties: Min 0, Max 1,
            // Step 0.25, raw "0.6" gives 0.6/0.25 = 2.4, rounded to 2, so "0.5"; raw "abc" gives
            // the default.
            if (d.Step > 0) v = d.Min + Math.Round((v - d.Min) / d.Step) * d.Step;
            return OptionDef.Fmt(Math.Max(d.Min, Math.Min(d.Max, v)));
        }
        public static double Num(OptionDef d, bool effective = false)
        {
            double v;
            // Toggle and choice text does not parse as a number, so for those kinds this returns
            // d.Default.
            return double.TryParse(effective ? Effective(d) : Own(d), NumberStyles.Float, CultureInfo.InvariantCulture, out v) ? v : d.Default;
        }

        public static void SetOwn(OptionDef d, string value)
        {
            // A value equal to the default is removed rather than stored, so the file holds only
            // differences; Publish(false) re-applies the hook even when going back to the default.
            value = Clean(d, value);
            if (value == d.DefaultText) _local.Remove(d.Key);
            else _local[d.Key] = value;
            _dirty = true;
            _saveAt = Time.realtimeSinceStartup + 0.6f;
            Publish(false);
        }
        public static void ResetMod(string modId)
        {
            // While in a host's lobby, host-scope options keep their own values, since the host's
            // values govern them anyway; only local-scope ones are reset.
            foreach (var d in For(modId)) if (!FromHost || !d.Host) _local.Remove(d.Key);
            _dirty = true;
            _saveAt = Time.realtimeSinceStartup + 0.2f;
            Publish(false);
        }

        // ------------------------------------------------------------------
        // Lobby sync: the host's host-scope values and perk tiers, nothing else.

        public static Dictionary<string, string> HostValues()
        {
            // Sends only host-scope values that differ from the default; a client's Publish reads
            // any missing key as the default, so the blob stays short.
            var map = new Dictionary<string, string>(StringComparer.Ordinal);
            foreach (var d in _defs)
            {
                if (!d.Host) continue;
                string v = Own(d);
                if (v != d.DefaultText) map[d.Key] = v;
            }
            // Perk tiers are merged last and overwrite an option value with the same key.
            foreach (var kv in PerkTiers.HostValues()) map[kv.Key] = kv.Value;   // the host's perk tiers go along
            return map;
        }
        public static void SetRemote(Dictionary<string, string> map)
        {
            // Returns early when nothing changed, comparing count and every pair, so a repeated
            // broadcast neither republishes nor logs again.
            if (map == null && _remote == null) return;
            if (map != null && _remote != null && map.Count == _remote.Count
                && map.All(kv => { string c; return _remote.TryGetValue(kv.Key, out c) && c == kv.Value; })) return;
            // Keeps the caller's dictionary itself rather than a copy.
            _remote = map;
            AGDKit.Kit.Log(map == null ? "left the host's lobby, using my own option values" : "using the host's option values (" + map.Count + ")");
            Publish(false);
        }

        // ------------------------------------------------------------------
        // Publishing.

        private static void Publish(bool all)
        {
            // For each definition: the own value, or for host-scope options while a remote map is
            // set, the host's cleaned value, or the default when the host omitted the key.
            var changed = new List<OptionDef>();
            foreach (var d in _defs)
            {
                string eff = Own(d);
                if (d.Host && _remote != null)
                    eff = _remote.TryGetValue(d.Key, out string r) ? Clean(d, r) : d.DefaultText;
                string old;
                bool had = _effective.TryGetValue(d.Key, out old);
                _effective[d.Key] = eff;
                // A first appearance counts as a change, so every option is reported as changed
                // the first time Publish runs after Load.
                if (!had || old != eff) changed.Add(d);
            }
            // Anything no longer defined goes with the mods that defined it
            if (_effective.Count > _defs.Count)
            {
                var live = new HashSet<string>(_defs.Select(d => d.Key), StringComparer.Ordinal);
                foreach (var k in _effective.Keys.Where(k => !live.Contains(k)).ToList()) _effective.Remove(k);
            }

            // The same dictionary object is set each time, so a reader holding it also sees later
            // updates in place.
            AppDomain.CurrentDomain.SetData("agd.options", _effective);   // shared record for every mod in this domain
            if (changed.Count > 0)
            {
                // The version moves only when some effective value actually changed.
                _version++;
                AppDomain.CurrentDomain.SetData("agd.options.v", _version);
            }

            // Game-state hooks read their value when built, so a live item is
            // rebuilt. On the initial load only values other than the default
            // are applied, since the default is the game's own value: writing
            // that would only strip what another mod had set on top.
            foreach (var d in changed)
                if (d.Item != null && (!all || Effective(d) != d.DefaultText))
                    AGDKit.Kit.Try("stat hook " + d.Key, () => StatHook.Apply(d, Effective(d)));
        }

        public static void Unload()
        {
            // Game fields are restored before the maps are cleared, and pending edits are written
            // before _loaded is reset so Save still runs.
            AGDKit.Kit.Try("stat hook restore", () => StatHook.RestoreAll());
            if (_dirty) Save();
            _effective.Clear();
            _defs.Clear();
            _remote = null;
            _loaded = false;
            AppDomain.CurrentDomain.SetData("agd.options", null);
            AppDomain.CurrentDomain.SetData("agd.options.v", null);
        }

        public static void Tick()
        {
            // Writes only once the delay set by SetOwn or ResetMod has passed.
            if (_dirty && Time.realtimeSinceStartup >= _saveAt) Save();
        }
        public static bool Dry;   // dry-run: never write
        /// <summary>
        /// Clears _dirty even when the write is skipped for Dry or before Load, so that skipped
        /// save is not retried.
        /// </summary>
        public static void Save()
        {
            _dirty = false;
            if (Dry || !_loaded) return;
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
                var o = new JObject();
                // Keys are sorted ordinally so the file layout stays stable between saves; every
                // value is written as a string, which Load reads back unchanged.
                foreach (var kv in _local.OrderBy(k => k.Key, StringComparer.Ordinal)) o[kv.Key] = kv.Value;
                File.WriteAllText(FilePath, o.ToString());
            }
            catch (Exception e) { AGDKit.Kit.Warn("could not save options: " + e.Message); }
        }
    }

    // ----------------------------------------------------------------------
    // Game-state hook: "set": "<Component>.<field>" on the named item, so an
    // option can act on the game with no code of its own. set writes the
    // value, multiply writes the game's own value times it. A toggle writes
    // true / false; a choice writes no game value.

    internal static class StatHook
    {
        /// <summary>
        /// The first value seen in one field of one object, kept until RestoreAll.
        /// </summary>
        private class Captured
        {
            public object Target;              // the UnityEngine.Object written to
            public System.Reflection.FieldInfo Field;
            public object Orig;
        }
        // Keyed by target instance + field, so every mod reads the same
        // original back, in any order the user toggles them.
        private static readonly Dictionary<string, Captured> _captured = new Dictionary<string, Captured>();

        /// <summary>
        /// Resolves the item, splits Field at its first dot into component type name and field
        /// name, and writes either the item itself ("Item") or the matching prefab component plus
        /// every live scene copy of it.
        /// </summary>
        public static void Apply(OptionDef d, string value)
        {
            Items.Item item = FindItem(d);
            if (item == null) { AGDKit.Kit.Warn("option " + d.Key + ": item '" + d.Item + "' not found"); return; }
            int cut = d.Field.IndexOf('.');
            string comp = d.Field.Substring(0, cut), field = d.Field.Substring(cut + 1);
            // Values come from Effective and are already cleaned, so a number option always
            // arrives in Fmt's invariant form here.
            object v = d.Kind == OptKind.Toggle ? (object)(value == "true")
                                                : (object)double.Parse(value, System.Globalization.CultureInfo.InvariantCulture);

            // "Item" is the item's own data, no component in between
            // (example: Item.speedModifier: 1.5 -> player moves 50% faster).
            if (comp == "Item") { Report(d, item.name + ".Item." + field, Set(item, field, v, d.Multiply, double.NaN)); return; }

            // The item's own data lives in its prefab (Items.Item.prefab); the
            // standard items have a live instance in scene too, but a spawned
            // one does not, so cover both.
            if (item.prefab == null) { AGDKit.Kit.Warn("option " + d.Key + ": " + item.name + " has no prefab"); return; }
            // Takes the first component, inactive children included, whose short type name equals
            // comp; the namespace is not compared.
            var component = item.prefab.GetComponentsInChildren<Component>(true)
                .FirstOrDefault(c => c != null && c.GetType().Name == comp);
            if (component == null) { AGDKit.Kit.Warn("option " + d.Key + ": " + item.name + " has no component " + comp); return; }

            // Writing the prefab first captures its original value, which OrigOf reads right after
            // as the base for every live copy.
            string first = Set(component, field, v, d.Multiply, double.NaN);

            // multiply must act on the game's own value, not on a live
            // instance another option already wrote: read it once off the
            // prefab and multiply every instance by that, so ten live
            // cursors are not ten times the size and two options never stack.
            double baseValue = d.Multiply ? OrigOf(component, field) : double.NaN;
            // Counts the live copies written, for the log line only.
            int live = 0;
            // This search returns prefab assets and inactive objects as well as scene objects,
            // hence the filters below.
            foreach (var c in Resources.FindObjectsOfTypeAll(component.GetType()).Cast<Component>())
            {
                if (c == null || c == component) continue;
                // Only objects in a valid scene are live copies.
                if (!c.gameObject.scene.IsValid()) continue;                    // a prefab asset is not in a scene
                var owner = c.transform;                                        // the component may sit on a child of the copy
                while (owner != null && !IsInstanceOf(owner.name, item.prefab.name)) owner = owner.parent;
                if (owner == null) continue;
                Set(c, field, v, d.Multiply, baseValue);
                live++;
            }
            // Example log result "1 -> 1.5 (+2 live)": prefab changed from 1 to 1.5 and two scene
            // copies written.
            Report(d, item.name + "." + comp + "." + field, first + (live > 0 ? " (+" + live + " live)" : ""));
        }

        private static void Report(OptionDef d, string target, string result)
        {
            string line = "stat " + d.Key + " -> " + target + ": " + result;
            // A missing field is a warning; every other result goes to the normal log.
            if (result.StartsWith("no field", StringComparison.Ordinal)) AGDKit.Kit.Warn(line);
            else AGDKit.Kit.Log(line);
        }

        private static Items.Item FindItem(OptionDef d)
        {
            // Without the game's design data nothing is found, and Apply warns that the item is
            // missing.
            if (AGDKit.Kit.Design == null) return null;
            // The game's own items keep their own name ("Cursor"); a mod's
            // items are prefixed, but the manifest may give either form.
            if (d.ModId == "base-game")
                return AGDKit.Kit.Design.itemList.FirstOrDefault(i => i != null && string.Equals(i.name, d.Item, StringComparison.Ordinal));
            // A mod's item is matched with its mod prefix added unless the manifest already has
            // it, compared case-insensitively; a base-game item must match exactly.
            string full = d.Item.StartsWith(d.ModId + "_", StringComparison.OrdinalIgnoreCase) ? d.Item : d.ModId + "_" + d.Item;
            return AGDKit.Kit.Design.itemList.FirstOrDefault(i => i != null && string.Equals(i.name, full, StringComparison.OrdinalIgnoreCase));
        }

        // An instance of a prefab is named "<prefab> (Clone)", or carries the
        // game's own " [..]" style suffixes.
        private static bool IsInstanceOf(string instance, string prefab)
        {
            // With prefab "Cursor": "Cursor", "Cursor(Clone)" and "Cursor (Clone)" match, while
            // "CursorBig" does not; the comparison is case-sensitive.
            if (!instance.StartsWith(prefab, StringComparison.Ordinal)) return false;
            if (instance.Length == prefab.Length) return true;
            char c = instance[prefab.Length];
            return c == '(' || c == ' ';
        }

        private static System.Reflection.FieldInfo FindField(object target, string field)
        {
            System.Reflection.FieldInfo f = null;
            // DeclaredOnly restricts each lookup to one type, so the loop walks base types to
            // reach inherited private fields; the nearest declaration wins.
            for (Type t = target.GetType(); f == null && t != null; t = t.BaseType)
                f = t.GetField(field, System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.DeclaredOnly);
            return f;
        }

        private static string KeyOf(object target, System.Reflection.FieldInfo f)
        {
            // Targets are cast to UnityEngine.Object for their instance id, so the prefab and each
            // live copy get separate keys.
            return ((UnityEngine.Object)target).GetInstanceID() + "." + f.Name;
        }

        // The unmodified game value, if anything, was stashed before a hook wrote.
        private static double OrigOf(object target, string field)
        {
            // NaN when the field is missing or nothing has been captured for it yet; a captured
            // bool converts to 1 or 0.
            var f = FindField(target, field);
            Captured c;
            return f != null && _captured.TryGetValue(KeyOf(target, f), out c)
                ? Convert.ToDouble(c.Orig, CultureInfo.InvariantCulture) : double.NaN;
        }

        private static string Set(object target, string field, object v, bool multiply, double baseValue)
        {
            var f = FindField(target, field);
            if (f == null) return "no field " + target.GetType().Name + "." + field;
            // Only the first write records the original, so repeated writes and other options
            // touching the same field still restore to the game's own value.
            object old = f.GetValue(target);
            string key = KeyOf(target, f);
            if (!_captured.ContainsKey(key)) _captured[key] = new Captured { Target = target, Field = f, Orig = old };
            // The base value is never the current field value, so multiplies do not stack:
            // original 4 times 0.5 writes 2 however often it is applied.
            if (multiply)
                v = (double.IsNaN(baseValue) ? Convert.ToDouble(_captured[key].Orig, CultureInfo.InvariantCulture) : baseValue)
                    * Convert.ToDouble(v, CultureInfo.InvariantCulture);
            // Converts to the field's own type; an int field with original 3 and multiplier 1.5
            // gets 4.5, which Convert.ChangeType rounds to the even 4.
            object av = f.FieldType == typeof(bool) ? (object)Convert.ToBoolean(v) : Convert.ChangeType(v, f.FieldType, CultureInfo.InvariantCulture);
            f.SetValue(target, av);
            // Returns the old and new field values for the log line.
            return old + " -> " + f.GetValue(target);
        }

        public static void RestoreAll()
        {
            foreach (var c in _captured.Values)
                if (!(c.Target as UnityEngine.Object == null)) c.Field.SetValue(c.Target, c.Orig);
            _captured.Clear();
        }
    }

    // ----------------------------------------------------------------------
    // Lobby sync. One host value blob, broadcast by the host's server; every
    // client except the host applies it while inside that lobby and falls
    // back to its own values as soon as it is out. The host ignores the
    // blob and keeps its own values; a late connection converges within a
    // broadcast or two.

    internal static class OptionsNet
    {
        /// <summary>
        /// _sent and _clients record what the last broadcast carried and to how many connections,
        /// _next paces checks every half second, and _resend forces a refresh every three seconds.
        /// </summary>
        private static bool _serializers, _client;
        private static int _clients = -1;
        private static string _sent;
        private static float _next, _resend;
        private static FishNet.Managing.NetworkManager _nm;

        // Called every frame: follows the current network manager, listens
        // for the host's values while a client of another's lobby, and
        // broadcasts this host's values while serving.
        public static void Poll()
        {
            // The string serializers for OptionsSync are registered only on the first poll.
            if (!_serializers)
            {
                _serializers = true;
                // The blob travels as a plain string.
                FishNet.Serializing.GenericWriter<OptionsSync>.SetWrite((w, v) => w.WriteString(v.Blob ?? ""));
                FishNet.Serializing.GenericReader<OptionsSync>.SetRead(r => new OptionsSync { Blob = r.ReadString() });
            }

            var nm = FishNet.InstanceFinder.NetworkManager;
            // On a switch to a new network manager, any remote values from the old one are dropped
            // so this player's own values apply again.
            if (nm != _nm)
            {
                bool hadManager = _nm != null;
                Forget();               // the old manager's state, retired with it
                _nm = nm;
                if (hadManager) Options.SetRemote(null);   // the manager changed; start from our own values
            }
            if (nm == null) return;

            // A client of someone else's lobby, until we host our own.
            bool client = nm.IsClientStarted && !nm.IsServerStarted;
            // A host is both client and server, so only a pure client listens; any change of role
            // registers or drops the handler.
            if (client != _client)
            {
                if (client)
                {
                    _client = true;
                    // Unregistering first keeps the handler from being registered twice on the
                    // same manager.
                    try { nm.ClientManager.UnregisterBroadcast<OptionsSync>(ClientGot); } catch (Exception) { }
                    nm.ClientManager.RegisterBroadcast<OptionsSync>(ClientGot);
                    // An empty map holds every host-scope option at its default until the first
                    // blob arrives.
                    Options.SetRemote(new Dictionary<string, string>());   // defaults until the host says otherwise
                }
                else
                {
                    _client = false;
                    try { nm.ClientManager.UnregisterBroadcast<OptionsSync>(ClientGot); } catch (Exception) { }
                    Options.SetRemote(null);
                }
            }

            // When not serving, the send state is reset so a new server broadcasts on its first
            // eligible poll.
            if (!nm.IsServerStarted)
            {
                _sent = null;
                _clients = -1;
                return;
            }

            float now = Time.unscaledTime;
            // Checks at most every half second.
            if (now < _next) return;
            _next = now + 0.5f;

            int clients = nm.ServerManager.Clients.Count;
            // The count includes the host's own connection, so one or fewer means no other player
            // to send to.
            if (clients <= 1) { _sent = null; _clients = clients; return; }     // only the host here
            string blob = Encode(Options.HostValues());
            // Sends when the blob or the client count changed, or three seconds passed; after a
            // failed send _sent stays unchanged, so a new blob is tried again on the next poll.
            if (blob == _sent && clients == _clients && now < _resend) return;
            _resend = now + 3f;                                                // the occasional freshening for any late joiner
            try { nm.ServerManager.Broadcast(new OptionsSync { Blob = blob }, true, FishNet.Transporting.Channel.Reliable); _sent = blob; _clients = clients; }
            catch (Exception e) { AGDKit.Kit.Warn("options: broadcast failed: " + e.Message); }
        }

        // Called by a loaded copy about to be retired: drop every link this
        // copy set up, so the replacement starts clean.
        public static void Unregister()
        {
            // Only drops the handler if this copy registered it on a still-known manager; errors
            // are ignored so the retirement still completes.
            try { if (_nm != null && _client) _nm.ClientManager.UnregisterBroadcast<OptionsSync>(ClientGot); } catch (Exception) { }
            Forget();
            Options.SetRemote(null);
        }

        private static void Forget()
        {
            _client = false;
            _sent = null;
            _clients = -1;
            _resend = 0;
            _nm = null;
        }

        private static void ClientGot(OptionsSync m, FishNet.Transporting.Channel ch)
        {
            var nm = FishNet.InstanceFinder.NetworkManager;
            // The host keeps its own values even if its client side receives the blob.
            if (nm != null && nm.IsServerStarted) return;   // we are the host here; ours win
            Options.SetRemote(Decode(m.Blob));
        }

        private static string Encode(Dictionary<string, string> map)
        {
            var sb = new System.Text.StringBuilder();
            // One "key=value" line per entry; Decode splits at the first '=', so a value may
            // contain '=' but no line may contain a newline.
            foreach (var kv in map) sb.Append(kv.Key).Append('=').Append(kv.Value).Append('\n');
            return sb.ToString();
        }
        private static Dictionary<string, string> Decode(string blob)
        {
            var map = new Dictionary<string, string>(StringComparer.Ordinal);
            // Blank lines are dropped, a line with no '=' or an empty key is skipped, and a
            // repeated key keeps its last value.
            foreach (var line in (blob ?? "").Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int cut = line.IndexOf('=');
                if (cut > 0) map[line.Substring(0, cut)] = line.Substring(cut + 1);
            }
            return map;
        }
    }
}
