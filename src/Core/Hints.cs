using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>
///  Additions a setting can carry alongside its values: whether it is hidden, its display name,
///  its order, whether it is read-only, and the optional extras below. A setting with none of
///  them uses <see cref="None"/>.
/// </summary>
public sealed record Hints(
    bool IsHidden,
    string? DisplayName,
    int Order,
    bool IsReadOnly)
{
    /// <summary>No additions: a plain .cfg key or a mod's own settings file.</summary>
    public static readonly Hints None = new(
        IsHidden: false,
        DisplayName: null,
        Order: 0,
        IsReadOnly: false);

    /// <summary>True for a setting marked as advanced.</summary>
    public bool IsAdvanced { get; init; }

    /// <summary>The rules that decide whether the setting is shown. Empty when none are given.</summary>
    public IReadOnlyList<ShowRule> ShowWhen { get; init; } = [];

    /// <summary>The Chinese label of each choice, by choice. Empty, not absent, where none is given.</summary>
    public IReadOnlyDictionary<string, string> ChoiceZh { get; init; } = new Dictionary<string, string>();

    /// <summary>Each choice's preview, by choice. Empty, not absent, where none is given, so consumers need no null checks of their own.</summary>
    public IReadOnlyDictionary<string, string> ChoicePreview { get; init; } = new Dictionary<string, string>();

    /// <summary>The maximum choices a computed setting can offer; <c>null</c> on anything else.</summary>
    public int? Makes { get; init; }

    /// <summary>The unqualified section name a note's <c>.returns</c> points at; <c>null</c> when there is none.</summary>
    public string? ReturnsOf { get; init; }
}

/// <summary>The answers a mod's .cfg header comment gives, carried on a <see cref="FoundSetting"/>.</summary>
public sealed record ModAnswer(
    bool IsChecked,
    Description? Problem,
    string? Blank,
    Description? BlankNote)
{
    /// <summary>No answer in the header.</summary>
    public static readonly ModAnswer None = new(
        IsChecked: false,
        Problem: null,
        Blank: null,
        BlankNote: null);

    /// <summary>The list entries of the answer. Empty when there are none.</summary>
    public IReadOnlyList<ListEntry> Entries { get; init; } = [];
}
