/*
 * Defines a closed family of setting kinds as nested records under one abstract record, so a
 * caller can match on the concrete type to pick an editor and read its parameters. Because they
 * are records, two kinds with equal parameters compare equal, though list parameters compare by
 * reference rather than by contents. Number.HasRange needs both bounds and a strictly larger
 * maximum: Number(true, 0, 10) has a range, while Number(true, 5, 5) or one missing bound does
 * not. EntryList.HasNumber only checks that both bounds are present, so EntryList(Min: 5, Max: 5)
 * counts as numeric.
 */
using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>Kind of configuration value exposed by a mod's <c>settings.ini</c>.</summary>
public abstract record SettingKind
{
    /// <summary>
    /// The private constructor is reachable only from types nested inside SettingKind, so no type
    /// declared elsewhere can derive from it and the kinds listed here are the only ones that can
    /// exist.
    /// </summary>
    private SettingKind() { }

    /// <summary>A simple on/off switch, rendered as a checkbox.</summary>
    public sealed record Toggle : SettingKind;

    /// <summary>A numeric value; <see cref="IsWhole"/> selects integer versus real.</summary>
    /// <param name="Min">Optional inclusive lower bound; both must be present to enable a slider.</param>
    /// <param name="Max">Optional inclusive upper bound.</param>
    public sealed record Number(bool IsWhole, double? Min, double? Max) : SettingKind
    {
        /// <summary><c>true</c> when both bounds are present and a range slider applies.</summary>
        public bool HasRange => Min is { } min && Max is { } max && max > min;
    }

    /// <summary>A single pick from a fixed list; the saved value is the chosen option's text.</summary>
    public sealed record Choice(IReadOnlyList<string> Options) : SettingKind;

    /// <summary>A keyboard shortcut captured as <c>Code</c> or <c>Ctrl + Code</c>.</summary>
    /// <param name="KeyNames">Unity <c>KeyCode</c> names a value must be one of; empty accepts any key.</param>
    /// <param name="AllowsModifiers">Whether Ctrl/Shift/Alt may prefix the key.</param>
    public sealed record Hotkey(IReadOnlyList<string> KeyNames, bool AllowsModifiers) : SettingKind;

    /// <summary>A plain text field.</summary>
    public sealed record Text : SettingKind;

    /// <summary>A single selectable inventory item, by <c>ItemType</c> name.</summary>
    public sealed record Item : SettingKind;

    /// <summary>A collection of inventory items with optional distinct-kind and blank-default caps.</summary>
    public sealed record ItemList(int? MaxKinds = null, bool AutoWhenBlank = false) : SettingKind;

    /// <summary>A list of <c>Kind=Count</c> pairs for inventory items.</summary>
    public sealed record ItemCounts(int? MaxKinds = null, int? MaxCount = null, bool AutoWhenBlank = false) : SettingKind;

    /// <summary>
    /// A comma-separated <c>Kind=Value</c> list, used by mods whose <c>Value</c> is not an inventory item, such as
    /// SCP-939 <c>ScanWeights</c>. When it has a <c>Min</c>/<c>Max</c> range the value may be a float, otherwise it is
    /// an integer; when it has a <c>Choices</c> list each value is one of those names instead of a number.
    /// </summary>
    public sealed record EntryList(
        int? MaxKinds = null,
        bool AutoWhenBlank = false,
        IReadOnlyList<string>? Choices = null,
        double? Min = null,
        double? Max = null)
        : SettingKind
    {
        /// <summary><c>true</c> for a numeric entry list, where both ends of the range are present.</summary>
        public bool HasNumber => Min is not null && Max is not null;
    }

    /// <summary>A comment-only heading row that delimits a group of entries.</summary>
    public sealed record Category : SettingKind;
}
