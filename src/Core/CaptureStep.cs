/*
 * A closed set of capture states: the private constructor lets only the three nested records
 * derive from it.
 */
namespace ModManager.Core;

/// <summary>
/// Where a capture stands: still waiting, cancelled, or done with a value.
/// </summary>
public abstract record CaptureStep
{
    private CaptureStep() { }

    public sealed record Waiting : CaptureStep;
    public sealed record Cancelled : CaptureStep;
    public sealed record Captured(string Value) : CaptureStep;
}
