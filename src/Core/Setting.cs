/*
 * Holds one player-adjustable mod setting as an immutable record whose values are all kept as
 * text. IsChanged compares Current with Default, and IsChangedThisSession compares Current with
 * AtStart, using case-sensitive string equality, so "1.0" against "1" counts as changed. Eight
 * values come through the constructor, and the rest are optional init properties with defaults.
 * Record equality compares the two choice dictionaries by reference, so settings holding identical
 * choices in separate dictionaries are not equal.
 */
using System.Collections.Generic;

namespace ModManager.Core
{
    /// <summary>
    /// One thing a mod offers the player to change.
    /// </summary>
    public sealed record Setting(
        SettingId Id,
        string Label,
        Description Description,
        SettingKind Kind,
        string Default,
        string Current,
        string AtStart,
        bool IsReadOnly)
    {
        /// <summary>
        /// Each constructor value is copied into an init property, so a with-expression can replace
        /// it later.
        /// </summary>
        public SettingId Id { get; init; } = Id;

        /// <summary>
        /// The setting's name, in plain words.
        /// </summary>
        public string Label { get; init; } = Label;

        /// <summary>
        /// What this setting is for.
        /// </summary>
        public Description Description { get; init; } = Description;

        public SettingKind Kind { get; init; } = Kind;

        /// <summary>
        /// The value the mod ships with, as text.
        /// </summary>
        public string Default { get; init; } = Default;

        /// <summary>
        /// What the setting is set to right now, as text.
        /// </summary>
        public string Current { get; init; } = Current;

        /// <summary>
        /// What it was set to when this session began, as text.
        /// </summary>
        public string AtStart { get; init; } = AtStart;

        public bool IsReadOnly { get; init; } = IsReadOnly;

        /// <summary>
        /// When the mod reads this value — see <see cref="ApplyMode"/>.
        /// </summary>
        public ApplyMode Apply { get; init; }

        /// <summary>
        /// Not a constructor value, so it stays false unless set in an initializer.
        /// </summary>
        public bool IsAdvanced { get; init; }

        /// <summary>
        /// Chinese display text for the choices.
        /// </summary>
        public IReadOnlyDictionary<string, string> ChoiceZh { get; init; } =
            new Dictionary<string, string>();

        /// <summary>
        /// A one-line preview per choice.
        /// </summary>
        public IReadOnlyDictionary<string, string> ChoicePreview { get; init; } =
            new Dictionary<string, string>();

        /// <summary>
        /// Left at the type's default value when not set.
        /// </summary>
        public WorldState World { get; init; }

        /// <summary>
        /// Defaults to shown for every record that was built without one.
        /// </summary>
        public bool IsShown { get; init; } = true;

        /// <summary>
        /// Null when not set.
        /// </summary>
        public int? Makes { get; init; }

        public SettingId ReturnsOf { get; init; }
        /// <summary>
        /// Starts as ModAnswer.None rather than the type's default value.
        /// </summary>
        public ModAnswer Answer { get; init; } = ModAnswer.None;

        /// <summary>
        /// True when the current value differs from the shipped default.
        /// </summary>
        public bool IsChanged => Current != Default;

        /// <summary>
        /// True when the current value differs from the value this session began with.
        /// </summary>
        public bool IsChangedThisSession => Current != AtStart;
    }
}
