/*
 * Holds per-mod state that other AGDKit code shares: the mod context, install and data folders, a
 * hidden host object for coroutines and templates, and a list of undo actions. Init must run
 * first, since ModId and Root feed the data folder, asset paths, log prefixes and the host's name;
 * Shutdown then runs the registered undo actions newest first and destroys the host with
 * everything parented under it. Reflect reads, writes and invokes members by name across a type's
 * whole inheritance chain, caching field lookups.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AGD.ModAPI;
using Core;
using UnityEngine;

namespace AGDKit
{
    /// <summary>
    /// Shared scaffolding for AGD C# mods: mod root + per-mod user data, a persistent
    /// coroutine host, game design-data lookups, and log helpers.
    ///
    /// Call <see cref="Init"/> from the entry point's OnEnable and <see cref="Shutdown"/>
    /// from OnDisable.
    /// </summary>
    public static class Kit
    {
        /// <summary>
        /// Created on first use of Host and cleared in Shutdown, so a later Host access builds a
        /// fresh one.
        /// </summary>
        private static GameObject _host;

        /// <summary>Context the mod was enabled with.</summary>
        public static IModContext Context { get; private set; }

        /// <summary>The mod's id.</summary>
        public static string ModId { get; private set; }

        /// <summary>The mod's install folder.</summary>
        public static string Root { get; private set; }

        /// <summary>Writable per-mod data folder under persistentDataPath/ModData/&lt;ModId&gt;.</summary>
        public static string DataDir { get; private set; }

        /// <summary>Call once from OnEnable.</summary>
        public static void Init(IModContext context)
        {
            Context = context;
            ModId = context.ModId;
            Root = context.InstallPath;
            // For a mod id "mymod" this resolves to persistentDataPath/ModData/mymod;
            // CreateDirectory does nothing if the folder exists.
            DataDir = Path.Combine(Path.Combine(Application.persistentDataPath, "ModData"), ModId);
            Directory.CreateDirectory(DataDir);
            // Drops any cleanup actions still registered, so a new enable starts with an empty
            // undo list.
            _cleanup.Clear();
        }

        /// <summary>Call from OnDisable: runs OnShutdown actions (LIFO), then kills the host.</summary>
        public static void Shutdown()
        {
            // Walks the list backwards so later registrations are undone first; each action gets
            // its own try so one failure does not stop the rest.
            for (int i = _cleanup.Count; i-- > 0;)
                try { _cleanup[i](); } catch (Exception e) { Error("cleanup: " + e); }
            _cleanup.Clear();
            // Destroying the host also removes Templates and every prefab instantiated under it.
            if (_host != null) UnityEngine.Object.Destroy(_host);
            // Destroy is deferred until the end of the frame, so the field is cleared explicitly
            // to let Host create a new object right away.
            _host = null;
        }

        private static readonly List<Action> _cleanup = new List<Action>();

        /// <summary>
        /// Register something to undo when the mod disables — game patches, material swaps,
        /// spawned replicas, hooked delegates, so disabling the mod puts the game back.
        /// Runs LIFO from <see cref="Shutdown"/>.
        /// </summary>
        public static void OnShutdown(Action a) => _cleanup.Add(a);

        /// <summary>Resolve a path relative to the mod's assets folder.</summary>
        public static string Asset(string relative)
            => Path.Combine(Root, "assets", relative.Replace('/', Path.DirectorySeparatorChar));

        /// <summary>Persistent host object for coroutines / runtime-built objects.</summary>
        public static GameObject Host
        {
            get
            {
                // Unity's null check also catches a host destroyed elsewhere, which is then
                // rebuilt.
                if (_host == null)
                {
                    _host = new GameObject("AGDKit_" + ModId);
                    // Keeps the host and its children alive across scene loads.
                    UnityEngine.Object.DontDestroyOnLoad(_host);
                }
                return _host;
            }
        }

        /// <summary>Inactive container for runtime-built templates that should never render.</summary>
        public static Transform Templates
        {
            get
            {
                // Looked up by child name on every access rather than stored, so a rebuilt host
                // gets a new container.
                var t = Host.transform.Find("Templates");
                if (t == null)
                {
                    var go = new GameObject("Templates");
                    // Deactivated before parenting, so nothing placed under it is ever active in
                    // the scene.
                    go.SetActive(false);
                    go.transform.SetParent(Host.transform, false);
                    t = go.transform;
                }
                return t;
            }
        }

        // ---- game design-data shortcuts ---------------------------------

        /// <summary>The game's design database.</summary>
        public static GameDesignData Design => DisputeLib.GameSingleton.GameDesignData;

        /// <summary>Find an item by prefab (asset) name in the design database.</summary>
        public static Items.Item FindItem(string name) =>
            Design.itemList.FirstOrDefault(i => i != null && i.name == name);

        /// <summary>Find a perk by prefab/asset name in the design database.</summary>
        public static Game.Perk FindPerk(string name) =>
            Design.perks.FirstOrDefault(p => p != null && p.name == name);

        /// <summary>Item tag by prefab (asset) name in the design database.</summary>
        public static Game.ItemTag Tag(string name) =>
            Design.itemTagList.FirstOrDefault(t => t != null && t.name == name);

        // ---- logging ----------------------------------------------------

        public static void Log(string msg) { Debug.Log($"[{ModId}] {msg}"); }
        /// <summary>
        /// All log helpers prefix messages with the mod id, so ModId must be set by Init first.
        /// </summary>
        public static void Warn(string msg) { Debug.LogWarning($"[{ModId}] {msg}"); }
        public static void Error(string msg) { Debug.LogError($"[{ModId}] {msg}"); }

        /// <summary>Run an action, logging any exception instead of breaking callers.</summary>
        public static void Try(string what, Action fn)
        {
            // The exception is logged with the label and not rethrown, so callers continue after a
            // failed action.
            try { fn(); } catch (Exception e) { Error($"{what} failed: {e}"); }
        }
    }

    /// <summary>
    /// Reflection helpers: read/write fields and invoke methods by name, including
    /// non-public ones declared anywhere in the type hierarchy.
    /// </summary>
    public static class Reflect
    {
        /// <summary>
        /// Covers instance and static, public and non-public members; combined with DeclaredOnly
        /// below, each type level is searched by itself.
        /// </summary>
        private const System.Reflection.BindingFlags AnyMember =
            System.Reflection.BindingFlags.Instance
          | System.Reflection.BindingFlags.Static
          | System.Reflection.BindingFlags.Public
          | System.Reflection.BindingFlags.NonPublic;

        /// <summary>
        /// Keyed by the runtime type and field name; a lookup for a derived type stores its own
        /// entry even if the field lives on a base class.
        /// </summary>
        private static readonly System.Collections.Generic.Dictionary<(Type, string), System.Reflection.FieldInfo>
            FieldCache = new System.Collections.Generic.Dictionary<(Type, string), System.Reflection.FieldInfo>();

        private static System.Reflection.FieldInfo Field(Type type, string name)
        {
            var key = (type, name);
            if (FieldCache.TryGetValue(key, out var cached)) return cached;
            System.Reflection.FieldInfo f = null;
            // Walks up the base types one level at a time because a lookup on a derived type does
            // not return private fields declared on its base classes.
            for (var t = type; t != null && f == null; t = t.BaseType)
                f = t.GetField(name, AnyMember | System.Reflection.BindingFlags.DeclaredOnly);
            // Caching misses too means repeated Has checks on absent fields skip the hierarchy
            // walk.
            FieldCache[key] = f;   // null cached too
            return f;
        }

        /// <summary>True if the object has the named field.</summary>
        public static bool Has(object o, string field) => o != null && Field(o.GetType(), field) != null;

        /// <summary>Set a field on an object by name; warns if missing.</summary>
        public static void Set(object o, string field, object value)
        {
            var f = Field(o.GetType(), field);
            if (f == null) { Kit.Warn($"no field {o.GetType().Name}.{field}"); return; }
            // A value of the wrong type goes through Convert.ChangeType; for example an int 3 for
            // a float field becomes 3f, and an incompatible value makes ChangeType throw.
            if (value != null && !f.FieldType.IsInstanceOfType(value))
                value = Convert.ChangeType(value, f.FieldType);
            f.SetValue(o, value);
        }

        /// <summary>Read a field by name, or default(T) if missing.</summary>
        public static T Get<T>(object o, string field)
        {
            var f = o == null ? null : Field(o.GetType(), field);
            // Returns default when the object is null or the field is missing; the stored value is
            // cast to T directly, without conversion.
            return f == null ? default : (T)f.GetValue(o);
        }

        /// <summary>Invoke a method by name and argument count, searching base types too.</summary>
        public static object Call(object o, string method, params object[] args)
        {
            for (var t = o.GetType(); t != null; t = t.BaseType)
            {
                // The first method whose name and parameter count match is chosen, starting from
                // the most derived type, so argument types are not compared when picking between
                // overloads.
                var m = t.GetMethods(AnyMember | System.Reflection.BindingFlags.DeclaredOnly).FirstOrDefault(x => x.Name == method && x.GetParameters().Length == args.Length);
                if (m != null) return m.Invoke(o, args);
            }
            // Unlike Set and Get, a missing method throws instead of warning.
            throw new MissingMethodException(o.GetType().Name, method);
        }
    }
}
