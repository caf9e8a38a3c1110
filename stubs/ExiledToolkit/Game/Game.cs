// Small working replacement for the ExiledToolkit sibling plug-in: its reads of the game (singletons,
// names from the language table, the game's language and key bindings, whether the player is typing)
// and the input gate that keeps the game's own input off while a mod's screen holds it.
using System.Reflection;
using GameCore.HotUpdate;
using Il2CppInterop.Runtime.InteropTypes;
using UnityEngine;

namespace ExiledToolkit.Game;

public static class GameSingleton
{
    /// <summary>The game's one T, read from its static Instance, or null while the game has none.</summary>
    public static T? Existing<T>() where T : class =>
        typeof(T).GetProperty("Instance", BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static)?.GetValue(null) as T;

    public static nint Pointer<T>() where T : Il2CppObjectBase => Existing<T>()?.Pointer ?? 0;
}

public static class GameNames
{
    /// <summary>The text the language table has for key in that language, or null.</summary>
    public static string? Translate(ConfigManager config, string key, LanguageType language) =>
        config._Config_Language_Dict is { } table && table.TryGetValue(key, out var row)
            ? NonEmpty(language == LanguageType.Chinese ? row.Chinese : row.English)
            : null;

    public static string? NonEmpty(string? text) => string.IsNullOrWhiteSpace(text) ? null : text;
}

public static class GameLanguage
{
    public static LanguageType Current { get; set; } = LanguageType.English;
    public static bool IsChinese() => Current == LanguageType.Chinese;
}

public sealed record GameKey(string Action, KeyCode Key, string Label);

public static class GameKeys
{
    private static readonly List<GameKey> Bound = new();
    /// <summary>The game binds a key to one of its actions.</summary>
    public static void Bind(string action, KeyCode key, string label) { Bound.RemoveAll(each => each.Action == action); Bound.Add(new(action, key, label)); }
    public static IReadOnlyList<GameKey> All() => Bound.ToList();
    internal static void Reset() => Bound.Clear();
}

public static class Typing
{
    /// <summary>Whether a text field of the game has the keyboard.</summary>
    public static bool IsActive { get; set; }
}

public static class InputGate
{
    private static readonly HashSet<string> Holders = new();
    /// <summary>Whether some screen holds the game's input off.</summary>
    public static bool IsHeld => Holders.Count > 0;
    public static void Opened(string holder) => Holders.Add(holder);
    public static void Closed(string holder) => Holders.Remove(holder);
    internal static void Reset() => Holders.Clear();
}
