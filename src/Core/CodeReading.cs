/*
 * Checks the changed byte runs from a session comparison against the known patch spans. It counts
 * which functions Harmony or declared claims account for, and gathers the uncovered bytes under
 * the function that encloses them. Names can later be filled in for functions that still have
 * none.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// What comparing two sessions' code found, and how much of that was explained.
///
/// Each changed run is checked against the known spans, sorted by their start.
/// Whatever part of a run no span covers is counted against the function it
/// lies in.
/// </summary>
public sealed record CodeReading(
    long Scanned,
    int Changed,
    int ByHarmony,
    int ByClaims,
    IReadOnlyList<UnreportedCode> Unreported)
{
    /// <summary>Changed functions that something did report.</summary>
    public int Reported => Changed - Unreported.Count;

    /// <param name="known">Only spans with something in them count; empty ones
    /// are skipped.</param>
    public static CodeReading Explain(
        long scanned,
        IReadOnlyList<CodeRun> runs,
        IReadOnlyList<CodeSpan> known,
        Func<uint, uint?> functionOf)
    {
        // Empty spans are dropped and the rest sorted by start, so the walk below can move one
        // cursor forward through each run.
        var spans = known.Where(span => span.End > span.Start).OrderBy(span => span.Start).ToList();
        var byHarmony = new HashSet<uint>();
        var byClaims = new HashSet<uint>();
        var unreported = new Dictionary<uint, (uint FirstAddress, int Bytes, int Runs)>();

        void Miss(uint start, uint end)
        {
            // When the lookup fails or returns a start past the address, the gap is filed under
            // its own start address.
            uint function = functionOf(start) is uint found && found <= start
                ? found
                : start; // no table entry either, which the scan itself says
            // Gaps in one function add up: bytes and run counts are summed, and the earliest
            // address is kept for the offset.
            unreported[function] = unreported.TryGetValue(function, out var existing)
                ? (Math.Min(existing.FirstAddress, start), existing.Bytes + (int)(end - start), existing.Runs + 1)
                : (start, (int)(end - start), 1);
        }

        foreach (var run in runs)
        {
            uint at = run.Rva;
            foreach (var span in spans)
            {
                if (span.End <= run.Rva || span.Start >= run.End)
                    continue;
                (span.Source is CodeSource.Harmony ? byHarmony : byClaims).Add(span.Function);
                // Take a run from 100 to 140 with spans 90 to 110 and 120 to 130. The cursor moves
                // to 110, 110 to 120 is missed, and the cursor moves to 130. After the loop, the
                // tail from 130 to 140 is missed.
                if (span.Start > at) Miss(at, span.Start);
                at = Math.Max(at, span.End);
            }
            if (at < run.End) Miss(at, run.End);
        }

        // A function counted by Harmony, by claims and by gaps alike still counts as one changed
        // function.
        int changed = byHarmony.Concat(byClaims).Concat(unreported.Keys).Distinct().Count();

        return new(scanned, changed, byHarmony.Count, byClaims.Count,
            [.. unreported
                .OrderBy(pair => pair.Key)
                .Select(pair => new UnreportedCode(
                    pair.Key,
                    (int)(pair.Value.FirstAddress - pair.Key),
                    pair.Value.Bytes,
                    pair.Value.Runs))]);
    }

    /// <summary>Changed code nothing on this desktop claimed and no name is
    /// known for.</summary>
    public IEnumerable<uint> Unnamed => Unreported.Where(code => code.Method is null).Select(code => code.Function);

    /// <summary>
    /// The same reading with every function that has no name yet resolved
    /// through <paramref name="nameOf"/>.
    /// </summary>
    public CodeReading Named(Func<uint, string?> nameOf) => this with
    {
        Unreported = [.. Unreported.Select(code => code with { Method = code.Method ?? nameOf(code.Function) })],
    };
}

/// <summary>
/// Changed code no known patch claimed: one function's share of
/// <see cref="CodeReading.Unreported"/>, which is what the mods page lists.
/// </summary>
public sealed record UnreportedCode(uint Function, int Offset, int Bytes, int Runs)
{
    /// <summary>The function's name, where one is known; null otherwise.</summary>
    public string? Method { get; init; }
}
