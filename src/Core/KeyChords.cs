/*
 * Matches each '+'-separated part of a chord to a given key name ignoring case. It then rebuilds
 * the chord as its one non-modifier key followed by the modifiers it holds, in the order of
 * Modifiers. Step turns one keyboard poll of a capture into such a chord.
 */
namespace ModManager.Core;

/// <summary>Normalizes remembered key chords to Controls' key names.</summary>
public static class KeyChords
{
    public static readonly IReadOnlyList<string> Modifiers =
    [
        "LeftControl",
        "RightControl",
        "LeftShift",
        "RightShift",
        "LeftAlt",
        "RightAlt",
    ];

    private static readonly HashSet<string> Ignored = ["None", "Mouse0", "Mouse1"];

    /// <summary>
    /// The trigger, then its modifiers in Controls' order; null when a part is
    /// not one of <paramref name="keyNames"/>, ignored or repeated, or when the
    /// chord has no single trigger.
    /// </summary>
    public static string Normalize(string text, IReadOnlyList<string> keyNames)
    {
        var chord = new List<string>();
        foreach (var part in text.Split('+').Select(part => part.Trim()))
        {
            var key = keyNames.FirstOrDefault(name => name.Equals(part, StringComparison.OrdinalIgnoreCase));
            // The casing comes from keyNames. An unknown, ignored or repeated key rejects the
            // whole chord.
            if (key is null || Ignored.Contains(key) || chord.Contains(key))
                return null;
            chord.Add(key);
        }

        // A lone key is returned as it is, even when it is a modifier.
        if (chord.Count is 1)
            return chord[0];

        // With "A" among the key names, "leftshift + a + leftcontrol" becomes "A + LeftControl +
        // LeftShift". Two non-modifiers, or only modifiers, give null.
        var triggers = chord.Where(key => !Modifiers.Contains(key)).ToList();
        return triggers.Count is 1
            ? string.Join(" + ", triggers.Concat(Modifiers.Where(chord.Contains)))
            : null;
    }

    /// <summary>
    /// One keyboard poll of a capture: Escape cancels; a key that is no modifier is captured with
    /// the modifiers held, in the form <see cref="Normalize"/> gives, when the setting allows them.
    /// A modifier alone waits for the key it goes with, unless the setting takes no modifiers.
    /// </summary>
    public static CaptureStep Step(IReadOnlyList<string> pressed, IReadOnlyList<string> heldModifiers, bool allowsModifiers)
    {
        if (pressed.Contains("Escape"))
            return new CaptureStep.Cancelled();
        var trigger = pressed.FirstOrDefault(key => !Ignored.Contains(key) && (!allowsModifiers || !Modifiers.Contains(key)));
        if (trigger is null)
            return new CaptureStep.Waiting();
        return new CaptureStep.Captured(allowsModifiers
            ? string.Join(" + ", Modifiers.Where(heldModifiers.Contains).Prepend(trigger))
            : trigger);
    }
}
