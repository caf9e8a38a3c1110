// Stand-in for UnityEngine's object model: Object, GameObject, Component, Behaviour, MonoBehaviour (with Awake,
// OnEnable, Start, Update, OnDisable, OnDestroy), ScriptableObject, Instantiate/Destroy,
// Application, Debug, Time, Screen, Resources and scenes. StandIn (not Unity's API) ticks frames for a host.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using UnityEngine.SceneManagement;

namespace UnityEngine
{
    /// <summary>
    /// Every object registers in the shared Live list on construction, and the Find and Resources
    /// lookups filter that list. Destroy queues into ToDestroy, which StandIn.EndOfFrame drains at
    /// the start and at the end of each Tick. Lifecycle sends Awake, OnEnable, OnDisable,
    /// OnDestroy, Start and Update by reflection. Its Around method compares each script's
    /// isActiveAndEnabled before and after a hierarchy change to choose between OnEnable and
    /// OnDisable. Instantiate copies a whole hierarchy through CloneTree and then points references
    /// inside it at the copies.
    /// </summary>
    public class Object
    {
        static int _ids;
        internal static readonly List<Object> Live = new List<Object>();
        internal static readonly List<Object> ToDestroy = new List<Object>();
        int _id;
        internal bool destroyed;
        string _name = "";

        public Object() { Register(); }
        void Register() { _id = ++_ids; Live.Add(this); destroyed = false; }

        public virtual string name { get => _name; set => _name = value ?? ""; }
        public int GetInstanceID() => _id;
        public override string ToString() => name + " (" + GetType().FullName + ")";
        public override int GetHashCode() => _id;
        public override bool Equals(object other) => other is Object o ? this == o : other == null && destroyed;

        public static bool operator ==(Object a, Object b)
        {
            bool an = a is null || a.destroyed, bn = b is null || b.destroyed;
            return an || bn ? an && bn : ReferenceEquals(a, b);
        }
        public static bool operator !=(Object a, Object b) => !(a == b);
        public static implicit operator bool(Object o) => !(o is null) && !o.destroyed;

        // Destroy takes effect at the end of the frame, as in Unity.
        public static void Destroy(Object o) { if (o) ToDestroy.Add(o); }
        /// <summary>
        /// The delay is ignored: the object goes at the end of the current frame. Unity waits t
        /// seconds before destroying it.
        /// </summary>
        public static void Destroy(Object o, float t) => Destroy(o);
        public static void DestroyImmediate(Object o) { if (o) o.DestroyNow(); }
        public static void DontDestroyOnLoad(Object o)
        {
            var go = o as GameObject ?? (o as Component)?.gameObject;
            if (go != null) go.transform.root.gameObject.ddol = true;
        }

        internal virtual void DestroyNow() { destroyed = true; Live.Remove(this); }

        public static T[] FindObjectsOfType<T>() where T : Object => FindObjectsOfType<T>(false);
        public static T[] FindObjectsOfType<T>(bool includeInactive) where T : Object
            => Live.OfType<T>().Where(o => InScene(o, includeInactive)).ToArray();
        public static T FindObjectOfType<T>() where T : Object => FindObjectsOfType<T>().FirstOrDefault();
        static bool InScene(Object o, bool inactive)
        {
            var go = o as GameObject ?? (o as Component)?.gameObject;
            return go != null && !o.destroyed && go.scene.IsValid() && (inactive || go.activeInHierarchy);
        }

        public static T Instantiate<T>(T original) where T : Object => Instantiate(original, null, false);
        public static T Instantiate<T>(T original, Transform parent) where T : Object => Instantiate(original, parent, false);
        public static T Instantiate<T>(T original, Transform parent, bool worldPositionStays) where T : Object
        {
            if (original is GameObject g) return GameObject.CloneTree(g, parent, worldPositionStays) as T;
            if (original is Component c)
            {
                int i = c.gameObject.comps.IndexOf(c);
                return GameObject.CloneTree(c.gameObject, parent, worldPositionStays).comps[i] as T;
            }
            var copy = (Object)original.MemberwiseClone();
            copy.Register();
            copy.name = original.name + "(Clone)";
            copy.OnCloned(original);
            return (T)copy;
        }
        public static T Instantiate<T>(T original, Vector3 position, Quaternion rotation) where T : Object
        {
            var t = Instantiate(original, null, false);
            var tr = (t as GameObject)?.transform ?? (t as Component)?.transform;
            if (tr != null) { tr.position = position; tr.rotation = rotation; }
            return t;
        }
        // A plain copy shares reference fields; types with their own lists copy them here.
        internal virtual void OnCloned(Object source) { }
        internal Object CloneShallow() { var o = (Object)MemberwiseClone(); o.Register(); o.OnCloned(this); return o; }
    }

    public class ScriptableObject : Object
    {
        public static T CreateInstance<T>() where T : ScriptableObject => (T)CreateInstance(typeof(T));
        /// <summary>
        /// Unity's CreateInstance runs the new object's Awake and OnEnable. This stub only
        /// constructs the object, so neither message reaches a ScriptableObject here.
        /// </summary>
        public static ScriptableObject CreateInstance(Type t) => (ScriptableObject)Activator.CreateInstance(t, true);
    }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public sealed class RequireComponent : Attribute
    {
        public readonly Type m_Type0;
        public RequireComponent(Type t) { m_Type0 = t; }
    }
    [AttributeUsage(AttributeTargets.Class)] public sealed class DisallowMultipleComponent : Attribute { }
    [AttributeUsage(AttributeTargets.Field)] public sealed class SerializeField : Attribute { }
    [AttributeUsage(AttributeTargets.Field)] public sealed class HideInInspector : Attribute { }

    public enum PrimitiveType { Sphere, Capsule, Cylinder, Cube, Plane, Quad }
    public enum Space { World, Self }

    public sealed class GameObject : Object
    {
        internal List<Component> comps = new List<Component>();
        internal bool active = true, asset, ddol;

        public GameObject() : this("New Game Object") { }
        public GameObject(string name) { this.name = name; comps.Add(new Transform { go = this }); }
        public GameObject(string name, params Type[] components) : this(name) { foreach (var t in components) AddComponent(t); }

        public Transform transform => (Transform)comps[0];
        public GameObject gameObject => this;
        public int layer { get; set; }
        /// <summary>
        /// Any string is accepted here, and CompareTag is a plain string comparison. Unity throws a
        /// UnityException when a tag not defined in the project is assigned.
        /// </summary>
        public string tag { get; set; } = "Untagged";
        public bool activeSelf => active;
        public bool activeInHierarchy => active && (transform.parent == null || transform.parent.gameObject.activeInHierarchy);
        public Scene scene => transform.root.gameObject.asset ? default : SceneManager.GetActiveScene();
        public bool CompareTag(string t) => tag == t;

        public void SetActive(bool value)
        {
            if (active == value) return;
            Lifecycle.Around(transform, () => active = value);
        }

        public T AddComponent<T>() where T : Component => (T)AddComponent(typeof(T));
        public Component AddComponent(Type t)
        {
            if (t == typeof(RectTransform) || t == typeof(Transform))
            {
                if (t == typeof(RectTransform) && !(transform is RectTransform)) ReplaceTransform();
                return transform;
            }
            for (var b = t; b != null; b = b.BaseType)
                foreach (RequireComponent r in b.GetCustomAttributes(typeof(RequireComponent), false))
                    if (GetComponent(r.m_Type0) == null) AddComponent(r.m_Type0);
            var c = (Component)Activator.CreateInstance(t, true);
            c.go = this;
            comps.Add(c);
            if (c is MonoBehaviour mb && activeInHierarchy) Lifecycle.Wake(mb);
            return c;
        }

        void ReplaceTransform()
        {
            var old = transform;
            var rt = new RectTransform { go = this };
            rt.CopyFrom(old);
            comps[0] = rt;
            old.DestroyGone();
        }

        public T GetComponent<T>() => (T)(object)GetComponent(typeof(T));
        public Component GetComponent(Type t) => comps.FirstOrDefault(c => !c.destroyed && t.IsInstanceOfType(c));
        public T[] GetComponents<T>() => comps.Where(c => !c.destroyed).OfType<T>().ToArray();
        public bool TryGetComponent<T>(out T c) { c = GetComponent<T>(); return c != null; }
        public T GetComponentInChildren<T>(bool includeInactive = false) => GetComponentsInChildren<T>(includeInactive).FirstOrDefault();
        public T[] GetComponentsInChildren<T>() => GetComponentsInChildren<T>(false);
        public T[] GetComponentsInChildren<T>(bool includeInactive)
        {
            var list = new List<T>();
            Collect(transform, includeInactive, list);
            return list.ToArray();
        }
        static void Collect<T>(Transform t, bool inactive, List<T> list)
        {
            if (!inactive && !t.gameObject.activeSelf) return;
            list.AddRange(t.gameObject.comps.Where(c => !c.destroyed).OfType<T>());
            foreach (var ch in t.children.ToList()) Collect(ch, inactive, list);
        }
        public T GetComponentInParent<T>(bool includeInactive = false)
        {
            for (var t = transform; t != null; t = t.parent)
                if (includeInactive || t.gameObject.activeInHierarchy)
                { var c = t.gameObject.GetComponent<T>(); if (c != null) return c; }
            return default;
        }

        public static GameObject Find(string name)
            => Live.OfType<GameObject>().FirstOrDefault(g => !g.destroyed && g.name == name && g.activeInHierarchy && g.scene.IsValid());

        public static GameObject CreatePrimitive(PrimitiveType type)
        {
            var go = new GameObject(type.ToString());
            go.AddComponent<MeshFilter>().sharedMesh = Primitives.Mesh(type);
            go.AddComponent<MeshRenderer>().sharedMaterial = new Material(Shader.Find("Universal Render Pipeline/Lit")) { name = "Lit" };
            switch (type)
            {
                case PrimitiveType.Cube: go.AddComponent<BoxCollider>(); break;
                case PrimitiveType.Sphere: go.AddComponent<SphereCollider>(); break;
                case PrimitiveType.Capsule: case PrimitiveType.Cylinder: go.AddComponent<CapsuleCollider>(); break;
                default: go.AddComponent<MeshCollider>().sharedMesh = go.GetComponent<MeshFilter>().sharedMesh; break;
            }
            return go;
        }

        internal override void DestroyNow()
        {
            if (destroyed) return;
            Lifecycle.Around(transform, () => active = false);
            foreach (var ch in transform.children.ToList()) ch.gameObject.DestroyNow();
            foreach (var c in comps.OfType<MonoBehaviour>().ToList()) if (c.awoken) Lifecycle.Send(c, "OnDestroy");
            transform.SetParent(null, false);
            foreach (var c in comps.ToList()) c.DestroyGone();
            base.DestroyNow();
        }

        // Instantiate: the whole hierarchy with its components' fields; references into the copied hierarchy point
        // at the copies, events start without runtime listeners (those are not serialized).
        internal static GameObject CloneTree(GameObject src, Transform parent, bool worldStays)
        {
            var map = new Dictionary<Object, Object>();
            var root = Copy(src, map);
            root.name = src.name + "(Clone)";
            foreach (var c in map.Values.OfType<Component>()) c.RemapFields(map);
            root.active = false;
            root.transform.SetParent(parent, worldStays && parent != null);
            Lifecycle.Around(root.transform, () => root.active = src.active);
            return root;
        }
        static GameObject Copy(GameObject src, Dictionary<Object, Object> map)
        {
            var go = (GameObject)src.CloneShallow();
            go.asset = false; go.ddol = false;
            map[src] = go;
            foreach (var c in src.comps.Where(c => !c.destroyed))
            {
                var n = (Component)c.CloneShallow();
                n.go = go;
                if (n is MonoBehaviour mb) mb.ResetLife();
                go.comps.Add(n);
                map[c] = n;
            }
            foreach (var ch in src.transform.children)
            {
                var cc = Copy(ch.gameObject, map);
                cc.transform.parentT = go.transform;
                go.transform.children.Add(cc.transform);
            }
            return go;
        }
        internal override void OnCloned(Object source) { comps = new List<Component>(); }
    }

    public class Component : Object
    {
        internal GameObject go;
        public GameObject gameObject => go;
        public Transform transform => go.transform;
        public override string name { get => go != null ? go.name : base.name; set { if (go != null) go.name = value; else base.name = value; } }
        public string tag { get => go.tag; set => go.tag = value; }
        public T GetComponent<T>() => go.GetComponent<T>();
        public Component GetComponent(Type t) => go.GetComponent(t);
        public T[] GetComponents<T>() => go.GetComponents<T>();
        public bool TryGetComponent<T>(out T c) => go.TryGetComponent(out c);
        public T GetComponentInChildren<T>(bool includeInactive = false) => go.GetComponentInChildren<T>(includeInactive);
        public T[] GetComponentsInChildren<T>() => go.GetComponentsInChildren<T>(false);
        public T[] GetComponentsInChildren<T>(bool includeInactive) => go.GetComponentsInChildren<T>(includeInactive);
        public T GetComponentInParent<T>(bool includeInactive = false) => go.GetComponentInParent<T>(includeInactive);
        public bool CompareTag(string t) => go.CompareTag(t);

        internal override void DestroyNow()
        {
            if (destroyed || this is Transform) return;
            if (this is MonoBehaviour mb && mb.awoken)
            {
                if (mb.enabled && go.activeInHierarchy) Lifecycle.Send(mb, "OnDisable");
                Lifecycle.Send(mb, "OnDestroy");
            }
            DestroyGone();
        }
        internal void DestroyGone() { go?.comps.Remove(this); destroyed = true; Live.Remove(this); }

        internal void RemapFields(Dictionary<Object, Object> map)
        {
            for (var t = GetType(); t != null && t != typeof(Component); t = t.BaseType)
                foreach (var f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    if (f.IsInitOnly && !typeof(Events.UnityEventBase).IsAssignableFrom(f.FieldType)) continue;
                    var v = f.GetValue(this);
                    if (v is Object o && map.TryGetValue(o, out var n)) f.SetValue(this, n);
                    else if (v is Events.UnityEventBase) f.SetValue(this, Activator.CreateInstance(v.GetType(), true));
                }
        }
    }

    public class Behaviour : Component
    {
        bool _enabled = true;
        public bool enabled
        {
            get => _enabled;
            set
            {
                if (_enabled == value) return;
                bool live = go != null && go.activeInHierarchy && this is MonoBehaviour;
                _enabled = value;
                if (!live) return;
                var mb = (MonoBehaviour)this;
                if (value) { if (!mb.awoken) Lifecycle.Wake(mb); else Lifecycle.Send(mb, "OnEnable"); }
                else if (mb.awoken) Lifecycle.Send(mb, "OnDisable");
            }
        }
        public bool isActiveAndEnabled => _enabled && go != null && go.activeInHierarchy;
    }

    public class MonoBehaviour : Behaviour
    {
        internal bool awoken, started;
        internal void ResetLife() { awoken = started = false; }
    }

    // The player loop's messages, sent by name to the scripts that define them, with exceptions logged as Unity does.
    internal static class Lifecycle
    {
        static readonly Dictionary<(Type, string), MethodInfo> Methods = new Dictionary<(Type, string), MethodInfo>();

        public static void Send(MonoBehaviour mb, string msg)
        {
            var key = (mb.GetType(), msg);
            if (!Methods.TryGetValue(key, out var m))
            {
                for (var t = mb.GetType(); m == null && t != null && t != typeof(MonoBehaviour); t = t.BaseType)
                    m = t.GetMethod(msg, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly, null, Type.EmptyTypes, null);
                Methods[key] = m;
            }
            if (m == null) return;
            try { m.Invoke(mb, null); }
            catch (TargetInvocationException e) { Debug.LogException(e.InnerException); }
        }

        public static void Wake(MonoBehaviour mb)
        {
            if (!mb.awoken) { mb.awoken = true; Send(mb, "Awake"); }
            if (mb.enabled && !mb.destroyed && mb.gameObject.activeInHierarchy) Send(mb, "OnEnable");
        }

        // Runs a change to the hierarchy and sends OnEnable/OnDisable to the scripts whose activity it changed.
        public static void Around(Transform root, Action change)
        {
            var before = Scripts(root).ToDictionary(m => m, m => m.isActiveAndEnabled);
            change();
            foreach (var kv in before)
            {
                var mb = kv.Key;
                if (mb.destroyed) continue;
                bool now = mb.isActiveAndEnabled;
                if (now && !kv.Value) Wake(mb);
                else if (!now && kv.Value && mb.awoken) Send(mb, "OnDisable");
            }
        }
        static IEnumerable<MonoBehaviour> Scripts(Transform t)
            => t.gameObject.comps.OfType<MonoBehaviour>().Concat(t.children.ToList().SelectMany(Scripts)).ToList();
    }

    // Not Unity's API: what a host (the game, a test) uses to run frames on the stand-in.
    public static class StandIn
    {
        static string _data;
        /// <summary>Application.persistentDataPath: $UNITY_PERSISTENT_DATA_PATH, else a folder under the temp folder.</summary>
        public static string DataPath
        {
            get => _data ?? Environment.GetEnvironmentVariable("UNITY_PERSISTENT_DATA_PATH") ?? Path.Combine(Path.GetTempPath(), "unity-standin", "persistent");
            set => _data = value;
        }
        /// <summary>How often Application.Quit was called.</summary>
        public static int Quits { get; internal set; }

        /// <summary>One frame: Start for new scripts, Update, then the frame's Destroy calls.</summary>
        public static void Tick(float dt = 1f / 60f)
        {
            EndOfFrame();   // what was destroyed between frames is gone before this one
            Time.Advance(dt);
            var scripts = Object.Live.OfType<MonoBehaviour>().Where(m => m.isActiveAndEnabled && m.awoken).ToList();
            foreach (var m in scripts) if (!m.started && m.isActiveAndEnabled) { m.started = true; Lifecycle.Send(m, "Start"); }
            // A frame here sends only Start and Update. Unity's player loop also sends FixedUpdate
            // and LateUpdate, which scripts never receive in this stub.
            foreach (var m in scripts) if (m.started && m.isActiveAndEnabled && !m.destroyed) Lifecycle.Send(m, "Update");
            EndOfFrame();
            InputSystem.InputSystem.EndFrame();
        }
        public static void Frames(int n, float dt = 1f / 60f) { for (int i = 0; i < n; i++) Tick(dt); }

        /// <summary>Runs the Destroy calls made since the last frame.</summary>
        public static void EndOfFrame()
        {
            while (Object.ToDestroy.Count > 0)
            {
                var list = Object.ToDestroy.ToList();
                Object.ToDestroy.Clear();
                foreach (var o in list) if (o) o.DestroyNow();
            }
        }

        /// <summary>Makes a hierarchy a prefab asset: out of every scene, found only by Resources.FindObjectsOfTypeAll.</summary>
        public static GameObject Asset(GameObject root) { root.asset = true; return root; }

        /// <summary>A controller with these clips, as the game's animator assets carry them.</summary>
        public static RuntimeAnimatorController Controller(string name, params AnimationClip[] clips)
            => new RuntimeAnimatorController { name = name, clips = clips.ToList() };

        /// <summary>Forgets every object and the input state (between tests); the clock runs on.</summary>
        public static void Reset()
        {
            foreach (var o in Object.Live.ToList()) o.destroyed = true;
            Object.Live.Clear();
            Object.ToDestroy.Clear();
            Time.Reset();
            Quits = 0;
            EventSystems.EventSystem.current = null;
            SceneManager.active = new Scene("SampleScene");
        }
    }

    public static class Time
    {
        public static float time { get; private set; }
        public static float deltaTime { get; private set; }
        public static float unscaledTime { get; private set; }
        public static float unscaledDeltaTime { get; private set; }
        /// <summary>
        /// Here this advances only by the dt passed to Tick. Unity reads a real clock, so time
        /// spent between frames does not count in this stub.
        /// </summary>
        public static float realtimeSinceStartup { get; private set; }
        /// <summary>
        /// Unity resets this on each scene load. Here it always equals time, even after
        /// SceneManager.LoadScene.
        /// </summary>
        public static float timeSinceLevelLoad => time;
        public static float timeScale { get; set; } = 1f;
        public static float fixedDeltaTime { get; set; } = 0.02f;
        public static int frameCount { get; private set; }
        internal static void Advance(float dt)
        {
            unscaledDeltaTime = dt; unscaledTime += dt; realtimeSinceStartup += dt;
            deltaTime = dt * timeScale; time += deltaTime; frameCount++;
        }
        internal static void Reset() { deltaTime = unscaledDeltaTime = 0; timeScale = 1; }   // the clock runs on, as a process's does
    }

    public static class Screen
    {
        /// <summary>
        /// The screen size is fixed at 1920 by 1080 and cannot change. Unity reports the actual
        /// window or display size.
        /// </summary>
        public static int width { get; private set; } = 1920;
        public static int height { get; private set; } = 1080;
    }

    public enum LogType { Error, Assert, Warning, Log, Exception }
    public enum RuntimePlatform { WindowsPlayer = 2, LinuxPlayer = 13 }

    public static class Application
    {
        public delegate void LogCallback(string condition, string stackTrace, LogType type);
        public static event LogCallback logMessageReceived;
        public static event Action quitting;
        /// <summary>
        /// isPlaying, productName, version and platform are fixed values here. Unity reports the
        /// project's settings and the platform the game is really running on.
        /// </summary>
        public static bool isPlaying => true;
        public static string productName => "Game";
        public static string version => "1.0";
        public static RuntimePlatform platform => RuntimePlatform.WindowsPlayer;
        public static string persistentDataPath { get { var p = StandIn.DataPath; Directory.CreateDirectory(p); return p; } }
        public static string dataPath => Path.Combine(AppContext.BaseDirectory, "Game_Data");
        /// <summary>
        /// The process keeps running: this only counts the call and raises quitting. Unity's Quit
        /// ends a built player.
        /// </summary>
        public static void Quit() { StandIn.Quits++; quitting?.Invoke(); }
        /// <summary>
        /// This only writes a log line. Unity opens the URL with the system's handler.
        /// </summary>
        public static void OpenURL(string url) => Debug.Log("OpenURL " + url);
        internal static void Logged(string m, string stack, LogType t) => logMessageReceived?.Invoke(m, stack, t);
    }

    public static class Debug
    {
        public static void Log(object m) => Write(m, LogType.Log);
        public static void LogWarning(object m) => Write(m, LogType.Warning);
        public static void LogError(object m) => Write(m, LogType.Error);
        public static void LogException(Exception e) => Write(e, LogType.Exception);
        static void Write(object m, LogType t)
        {
            string s = m?.ToString() ?? "Null";
            Console.WriteLine(t == LogType.Log ? s : t + ": " + s);
            Application.Logged(s, m is Exception e ? e.StackTrace ?? "" : "", t);
        }
    }

    public static class Resources
    {
        public static Object[] FindObjectsOfTypeAll(Type t) => Object.Live.Where(o => !o.destroyed && t.IsInstanceOfType(o)).ToArray();
        public static T[] FindObjectsOfTypeAll<T>() where T : Object => Object.Live.OfType<T>().Where(o => !o.destroyed).ToArray();
    }
}

namespace UnityEngine.SceneManagement
{
    public struct Scene
    {
        readonly string _name;
        internal Scene(string name) { _name = name; }
        public string name => _name;
        public bool isLoaded => _name != null;
        public bool IsValid() => _name != null;
        public GameObject[] GetRootGameObjects()
            => Object.Live.OfType<GameObject>().Where(g => !g.destroyed && g.transform.parent == null && g.scene.IsValid()).ToArray();
    }

    public enum LoadSceneMode { Single, Additive }

    public static class SceneManager
    {
        internal static Scene active = new Scene("SampleScene");
        public static event Action<Scene, LoadSceneMode> sceneLoaded;
        public static Scene GetActiveScene() => active;
        /// <summary>Single mode: every scene object not kept by DontDestroyOnLoad goes, then sceneLoaded is raised.</summary>
        public static void LoadScene(string name)
        {
            // This stub accepts any name and finishes at once, destroying the old roots and
            // raising sceneLoaded before returning. Unity completes LoadScene in the next frame
            // and logs an error for a scene that is not in the build.
            foreach (var g in active.GetRootGameObjects()) if (!g.ddol) g.DestroyNow();
            active = new Scene(name);
            sceneLoaded?.Invoke(active, LoadSceneMode.Single);
        }
    }
}
