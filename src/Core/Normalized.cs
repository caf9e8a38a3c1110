/*
 * Declares the outcome of deciding one player config value: the value to write back, with a flag
 * for whether it was clamped, or a refusal whose reason is given in English and Simplified
 * Chinese.
 */
namespace ModManager.Core;

/// <summary>
/// What is decided about one player config value before it is written back.
/// Closed, so no other outcome can be added.
/// </summary>
public abstract record Normalized
{
    private Normalized() { }

    /// <summary>The value to write back, and whether it had to be clamped.</summary>
    public sealed record Accepted(string Value, bool WasClamped) : Normalized;

    /// <summary>The value is refused, with the reason to show the player.</summary>
    public sealed record Rejected(BilingualText Reason) : Normalized;
}

/// <param name="English">English text.</param>
/// <param name="Chinese">Simplified Chinese text.</param>
public sealed record BilingualText(string English, string Chinese);
