/*
 * Models the result of scanning one DLL as a closed choice: a readable file with its plugin GUIDs
 * and metadata facts, or an unreadable one with a reason. Powers is computed on each access,
 * through Powers.Of for a Read and as just Unreadable otherwise. IncomingDll pairs a scan with an
 * IsNew flag.
 */
using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>What one DLL turned out to be once its manifest has been read.</summary>
/// <remarks>
/// Either the DLL was read, carrying its plugin GUIDs and metadata facts, or it couldn't be read
/// at all.
/// </remarks>
public abstract record DllScan
{
    /// <summary>
    /// Private, so only the nested Read and Unreadable records can derive; this is what lets Powers
    /// treat anything that isn't Read as Unreadable.
    /// </summary>
    private DllScan()
    {
    }

    /// <returns>The powers this DLL exercises, or <see cref="ModManager.Core.Power.Unreadable">Unreadable</see> when there were none to read.</returns>
    public IReadOnlyCollection<Power> Powers => this is Read read
        ? Core.Powers.Of(read.Facts)
        : new[] { Power.Unreadable };

    /// <summary>A DLL whose bytes could be read at all.</summary>
    /// <param name="PluginGuids">Every <c>[BepInPlugin]</c> GUID among its types, in manifest order.</param>
    public sealed record Read(IReadOnlyList<string> PluginGuids, DllFacts Facts) : DllScan;

    /// <summary>A DLL whose bytes couldn't be read at all.</summary>
    /// <param name="Reason">What the read failed with.</param>
    public sealed record Unreadable(string Reason) : DllScan;
}

/// <summary>
/// One file in the sweep's candidate list paired with what reading it turned out to be.
/// </summary>
/// <param name="IsNew">Whether this DLL is new.</param>
public sealed record IncomingDll(DllScan Scan, bool IsNew);
