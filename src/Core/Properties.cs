/*
 * Turns a setting's type and allowed values into a SettingKind, then lets a declared control
 * override that kind for item, category and list editors. Classify runs first, and its result is
 * passed as the kind to WithControl. WithControl checks that the control fits the setting, builds
 * the new kind from the ItemRules and EntryRules, and adds at most one note saying what was not
 * used. ShowRule only holds a condition's target name and values as written; nothing here checks
 * them.
 */
namespace ModManager.Core
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>What a list of items may hold, given as <c>RULES:</c> on its control's line.</summary>
    /// <param name="MaxKinds">The most kinds of item the list may hold at once, or nothing where it is unlimited.</param>
    /// <param name="MaxCount">The most of each kind an <c>ItemCounts</c> list may carry at once, or nothing where it is unlimited.</param>
    /// <param name="AutoWhenBlank">Whether the game fills an empty list with items on its own.</param>
    public sealed record ItemRules(int? MaxKinds, int? MaxCount, bool AutoWhenBlank)
    {
        /// <summary>Nothing given, so a list holds as many items as the game allows and is left to it to fill.</summary>
        public static readonly ItemRules None = new(MaxKinds: null, MaxCount: null, AutoWhenBlank: false);
    }

    /// <summary>What an item in an <c>EntryList</c> has to be given as.</summary>
    /// <param name="Choices">The names an item has to be, or nothing where any name is allowed.</param>
    /// <param name="Min">The least a number in the item may be, or nothing where it has no minimum.</param>
    /// <param name="Max">The most a number in the item may be, or nothing where it has no maximum.</param>
    public sealed record EntryRules(IReadOnlyList<string>? Choices, double? Min, double? Max)
    {
        /// <summary>Nothing given, so an item may be put together any way.</summary>
        public static readonly EntryRules None = new(Choices: null, Min: null, Max: null);
    }

    /// <summary>What a setting is allowed to be, classified from the source.</summary>
    public abstract record Acceptable
    {
        /// <summary>
        /// The private constructor means only the three nested records can derive, so code matching
        /// on Any, Range and Values covers every case.
        /// </summary>
        private Acceptable()
        {
        }

        /// <summary>
        /// Anything at all, when nothing says otherwise.
        /// </summary>
        public sealed record Any : Acceptable;

        /// <summary>
        /// A number anywhere between <paramref name="Min"/> and <paramref name="Max"/>.
        /// </summary>
        /// <param name="Min">The least allowed, inclusive.</param>
        /// <param name="Max">The most allowed, inclusive.</param>
        public sealed record Range(double Min, double Max) : Acceptable;

        /// <summary>
        /// One of the <paramref name="Options"/>.
        /// </summary>
        /// <param name="Options">The values allowed.</param>
        public sealed record Values(IReadOnlyList<string> Options) : Acceptable;
    }

    /// <summary>
    /// The possible kinds of setting-types.
    /// </summary>
    public static class SettingKinds
    {
        /// <summary>
        /// Whole numbers.
        /// </summary>
        private static readonly HashSet<Type> WholeTypes = [
            typeof(int), typeof(long), typeof(short), typeof(byte),
            typeof(sbyte), typeof(uint), typeof(ulong), typeof(ushort)
        ];

        /// <summary>
        /// Fractional numbers.
        /// </summary>
        private static readonly HashSet<Type> FractionalTypes = [typeof(float), typeof(double), typeof(decimal)];

        /// <summary>
        /// Classifies a setting from its type and what it is allowed to be.
        /// </summary>
        /// <param name="type">The type of the setting.</param>
        /// <param name="acceptable">What it is allowed to be.</param>
        /// <param name="keyNames">The names of the keys.</param>
        /// <returns>The classification.</returns>
        public static SettingKind Classify(Type type, Acceptable acceptable, IReadOnlyList<string> keyNames)
        {
            // The order matters only where later checks could overlap. Types such as char are in
            // neither number set and fall through to the last line.
            if (type == typeof(bool))
            {
                return new SettingKind.Toggle();
            }

            if (WholeTypes.Contains(type))
            {
                // Whole-number types map to a Number with IsWhole true, which WithControl later
                // requires for Item and Category.
                return Number(isWhole: true, acceptable);
            }

            if (FractionalTypes.Contains(type))
            {
                return Number(isWhole: false, acceptable);
            }

            // A keyboard shortcut is offered as a held hotkey.
            if (type.Name == "KeyboardShortcut")
            {
                return new SettingKind.Hotkey(keyNames, AllowsModifiers: true);
            }

            // A shortcut is matched by type name before this check, so a type named
            // KeyboardShortcut never reaches the enum handling.
            if (type.IsEnum)
            {
                return Enum(type, acceptable, keyNames);
            }

            // A string or other type with Values becomes a Choice of exactly those options. A
            // Range or Any on such a type is dropped, and the result is Text.
            return acceptable is Acceptable.Values values ? new SettingKind.Choice(values.Options) : new SettingKind.Text();
        }

        /// <summary>
        /// Only a Range sets the limits; a Values list on a numeric setting is ignored and the
        /// Number is unbounded.
        /// </summary>
        private static SettingKind Number(bool isWhole, Acceptable acceptable) => acceptable is Acceptable.Range range
            ? new SettingKind.Number(isWhole, range.Min, range.Max)
            : new SettingKind.Number(isWhole, null, null);

        /// <summary>
        /// The flags check comes before the name check, so a flags enum named KeyCode would still
        /// become Text.
        /// </summary>
        private static SettingKind Enum(Type type, Acceptable acceptable, IReadOnlyList<string> keyNames)
        {
            // A flags enum is several at once, so it has no single value to offer.
            if (type.IsDefined(typeof(FlagsAttribute), false))
            {
                return new SettingKind.Text();
            }

            // A KeyCode is offered as a hotkey rather than a list of every key.
            if (type.Name == "KeyCode")
            {
                return new SettingKind.Hotkey(keyNames, AllowsModifiers: false);
            }

            // Given Values replace the enum's names without being checked against them. With no
            // Values, an enum with members A, B and C becomes Choice [A, B, C] in declared order.
            IReadOnlyList<string> options = acceptable is Acceptable.Values values ? values.Options : [.. System.Enum.GetNames(type)];
            return new SettingKind.Choice(options);
        }

        /// <summary>Attaches a <c>CONTROL:</c> to a classification.</summary>
        /// <param name="type">The setting's own type.</param>
        /// <param name="kind">What the setting was classified as.</param>
        /// <param name="control">What was declared.</param>
        /// <param name="rules">The list rules given with a list.</param>
        /// <param name="entry">The item-entry rules, where a list's items are composite.</param>
        /// <returns>What it is classified as, and a note where a control does not apply to it.</returns>
        public static (SettingKind Kind, string? Note) WithControl(Type type, SettingKind kind, SettingControl control, ItemRules? rules = null, EntryRules? entry = null)
        {
            // Missing rules fall back to the empty defaults, so the code below never sees null.
            entry ??= EntryRules.None;
            // Item and Category need a whole-number setting, while the list controls need a string
            // setting. This uses the classified kind, not the raw type, so an int setting counts
            // only because Classify made it a whole Number.
            var needsWholeNumber = control is SettingControl.Item or SettingControl.Category;
            var isWholeNumber = kind is SettingKind.Number number && number.IsWhole;
            rules ??= ItemRules.None;

            // For example, ItemList on an int setting fails the string test. The original kind is
            // returned with a note, and no control is applied.
            if (!(needsWholeNumber ? isWholeNumber : type == typeof(string)))
            {
                return (kind, "the control " + control + " needs " + (needsWholeNumber ? "a whole-number setting" : "a string setting") + ", so it is not used");
            }

            // This runs only after the type check passes, so an unknown control throws only for a
            // setting that would otherwise fit.
            SettingKind resolved = control switch
            {
                SettingControl.Item => new SettingKind.Item(),
                SettingControl.ItemList => new SettingKind.ItemList(rules.MaxKinds, rules.AutoWhenBlank),
                SettingControl.ItemCounts => new SettingKind.ItemCounts(rules.MaxKinds, rules.MaxCount, rules.AutoWhenBlank),
                SettingControl.Category => new SettingKind.Category(),
                SettingControl.List => new SettingKind.EntryList(rules.MaxKinds, rules.AutoWhenBlank, entry.Choices, entry.Min, entry.Max),
                _ => throw new ArgumentOutOfRangeException(nameof(control), control, null),
            };

            // Records compare by value, so rules built with all nulls and false equal
            // ItemRules.None and raise no note. Other rules still leave Item and Category resolved
            // but unaffected.
            if (needsWholeNumber && rules != ItemRules.None)
            {
                return (resolved, "MaxKinds, MaxCount and AutoWhenBlank are for ItemList and ItemCounts, so they are not used on " + control);
            }

            // Only ItemCounts reads MaxCount. On ItemList or List it is dropped, and the resolved
            // kind is still returned. Only the first check that applies gives a note, so a setting
            // breaking both rules reports only the earlier one.
            if ((control is SettingControl.ItemList or SettingControl.List) && rules.MaxCount is not null)
            {
                return (resolved, "MaxCount is for ItemCounts, so it is not used on " + control);
            }

            // No note means the control and every given rule were used.
            return (resolved, null);
        }
    }

    /// <summary>What a setting has to be before it is shown, given as <c>SHOWN_BY:</c> on its own line.</summary>
    /// <param name="Target">The name of the setting that decides whether it is shown, as written in the source.</param>
    /// <param name="Values">The values of it that show this one, as written in the source.</param>
    public sealed record ShowRule(string Target, IReadOnlyList<string> Values);
}
