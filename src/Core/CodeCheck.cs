/*
 * Represents the code-check outcome as nested record cases that callers tell apart by type.
 */
namespace ModManager.Core;

// Outcome of the code-check step: finished with a reading, skipped for a reason, or still running.
public abstract record CodeCheck
{
    /// <summary>
    /// With a private constructor, only the nested records can derive from this type.
    /// </summary>
    private CodeCheck()
    {
    }

    public sealed record Done(CodeReading Reading, IReadOnlyList<string> Changers) : CodeCheck;

    public sealed record NoScan(NoScanReason Reason) : CodeCheck;

    public sealed record Checking : CodeCheck;

    public const int Shown = 20;
}
