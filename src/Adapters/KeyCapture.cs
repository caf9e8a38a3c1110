/*
 * Polls Unity's keyboard for the setting chosen by Start. Each Poll collects the keys that went
 * down this frame and the modifier keys held, then hands both to KeyChords.Step along with whether
 * the setting accepts modifiers. Stop clears the target, after which Poll returns Waiting without
 * reading any input.
 */
using ModManager.Core;
using UnityEngine;

namespace ModManager.Adapters;

/// From one keyboard poll to the next, lists which keys go down and which modifiers are held;
/// turning that into something to record is left to ModManager.Core.KeyChords.
internal sealed class KeyCapture
{
    /// <summary>
    /// Distinct drops KeyCode values listed twice under alias names, so each key is checked once
    /// and reported by a single name.
    /// </summary>
    private static readonly (KeyCode Code, string Name)[] Keys = Enum.GetValues(typeof(KeyCode)).Cast<KeyCode>()
        .Distinct().Select(code => (code, code.ToString())).ToArray();
    private static readonly (KeyCode Code, string Name)[] ModifierKeys =
        Keys.Where(key => KeyChords.Modifiers.Contains(key.Name)).ToArray();

    public SettingId Target { get; private set; }
    private bool _allowsModifiers;

    public void Start(SettingId id, bool allowsModifiers) { Target = id; _allowsModifiers = allowsModifiers; }
    public void Stop() => Target = null;

    /// One poll: Waiting while no setting is targeted or nothing goes down, else the step
    /// KeyChords makes of the keys pressed and the modifiers held.
    public CaptureStep Poll()
    {
        if (Target == null)
            return new CaptureStep.Waiting();
        var presses = new List<string>();
        foreach ((KeyCode code, string name) in Keys)
            if (Input.GetKeyDown(code)) presses.Add(name);
        if (presses.Count == 0)
            return new CaptureStep.Waiting();
        List<string> extra = ModifierKeys.Where(key => Input.GetKey(key.Code)).Select(key => key.Name).ToList();
        return KeyChords.Step(presses, extra, _allowsModifiers);
    }
}
