// Stand-in for the Unity engine as the IL2CPP interop assemblies show it: objects and components
// wrapping a native pointer, Time, Input, Application and GUIUtility. The engine's player loop is
// the stand-in's Frames: each Tick is one frame that sends Update to every live component, the way
// Unity sends its messages, and a requested quit sends OnApplicationQuit.
using System.Reflection;
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.InteropTypes;

namespace UnityEngine;

public class Object : Il2CppObjectBase
{
    public Object(nint pointer) : base(pointer) { }
    public static void DontDestroyOnLoad(Object target) { }
}

public class Component : Object { public Component(nint pointer) : base(pointer) { } }
public class Behaviour : Component { public Behaviour(nint pointer) : base(pointer) { } }
public class MonoBehaviour : Behaviour { public MonoBehaviour(nint pointer) : base(pointer) { } }

public sealed class GameObject : Object
{
    public GameObject(string name) : base(IL2CPP.il2cpp_object_new(0)) => this.name = name;
    public string name { get; set; }

    /// <summary>Builds the component through its pointer constructor, as Il2CppInterop does, and puts it in the player loop.</summary>
    public Component AddComponent(Type type)
    {
        var component = (Component)Activator.CreateInstance(type, IL2CPP.il2cpp_object_new(0))!;
        Frames.Live.Add(component);
        return component;
    }

    public T AddComponent<T>() where T : Component => (T)AddComponent(typeof(T));
}

public static class Time
{
    public static float realtimeSinceStartup { get; internal set; }
    public static int frameCount { get; internal set; }
}

public static class Input
{
    public static bool GetKeyDown(KeyCode key) => Frames.Down.Contains(key);
    public static bool GetKey(KeyCode key) => Frames.Down.Contains(key) || Frames.Held.Contains(key);
}

public static class Application
{
    public static string version { get; set; } = "1.0.0";
    /// <summary>The addresses the game was asked to open, oldest first.</summary>
    public static List<string> Opened { get; } = new();
    public static bool IsQuitting { get; private set; }
    public static void OpenURL(string url) => Opened.Add(url);
    public static void Quit() => IsQuitting = true;
    internal static void Reset() { IsQuitting = false; Opened.Clear(); }
}

public static class GUIUtility
{
    public static string systemCopyBuffer { get; set; } = "";
}

/// <summary>The stand-in's player loop: one Tick is one frame.</summary>
public static class Frames
{
    internal static readonly List<Component> Live = new();
    internal static readonly HashSet<KeyCode> Down = new();
    internal static readonly HashSet<KeyCode> Held = new();

    /// <summary>Runs one frame of the given length with these keys going down in it; then quits if asked to.</summary>
    public static void Tick(float seconds = 1 / 60f, params KeyCode[] pressed)
    {
        Time.frameCount++;
        Time.realtimeSinceStartup += seconds;
        Down.Clear();
        Down.UnionWith(pressed);
        Send("Update");
        Down.Clear();
        if (Application.IsQuitting) { Send("OnApplicationQuit"); Live.Clear(); }
    }

    /// <summary>Keeps a key held (a modifier, say) until Release.</summary>
    public static void Hold(KeyCode key) => Held.Add(key);
    public static void Release(KeyCode key) => Held.Remove(key);

    /// <summary>A new start of the game: no components, no keys, time and frames from zero.</summary>
    public static void Reset()
    {
        Live.Clear(); Down.Clear(); Held.Clear();
        Time.frameCount = 0;
        Time.realtimeSinceStartup = 0;
        Application.Reset();
    }

    private static void Send(string message)
    {
        foreach (var component in Live.ToList())
            component.GetType().GetMethod(message, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, Type.EmptyTypes, null)
                ?.Invoke(component, null);
    }
}
