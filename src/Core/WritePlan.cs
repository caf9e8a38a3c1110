/*
 * Decides whether a settings change is refused, written as given, or written clamped with a
 * bilingual notice, and returns that decision as a closed pair of records. Read-only settings are
 * refused before the raw text is looked at; everything else goes through ValueInput.Normalize.
 */
using System;

namespace ModManager.Core;

/// <summary>What the engine should do with an attempted settings change — written as a data structure rather than imperatively, so the "clamp, flag it, or refuse" logic is unit-testable without touching the game.</summary>
public abstract record WritePlan
{
    /// <summary>
    /// A private constructor means only the nested Write and Refuse records can derive, so callers
    /// can match on exactly those two outcomes.
    /// </summary>
    private WritePlan() { }

    /// <summary>Work out what to do with a setting, and wrap the outcome — clamped in range and flagged, or refused outright.</summary>
    public static WritePlan For(Setting setting, string raw)
    {
        if (setting.IsReadOnly)
            return Refused(setting, new BilingualText(
                "This setting can't be changed here.",
                "此设置不能在这里修改。"));

        switch (ValueInput.Normalize(setting.Kind, raw))
        {
            // This must stay above the plain Accepted case, which would otherwise match first and
            // drop the clamp note; the note's flag is false here and true for refusals.
            case Normalized.Accepted { WasClamped: true } a:
                return new Write(a.Value, new SettingNote(setting.Id, false, new BilingualText(
                    $"Out of range, set to {a.Value}.",
                    $"超出范围，已设为 {a.Value}。")));
            case Normalized.Accepted a:
                return new Write(a.Value, null);
            case Normalized.Rejected r:
                return Refused(setting, r.Reason);
            default:
                // Reached only if Normalize returns something other than Accepted or Rejected,
                // including null.
                throw new ArgumentOutOfRangeException(nameof(raw));
        }
    }

    private static Refuse Refused(Setting setting, BilingualText reason)
        => new(new SettingNote(setting.Id, true, reason));

    public sealed record Write(string Value, SettingNote Note) : WritePlan;

    public sealed record Refuse(SettingNote Note) : WritePlan;
}
