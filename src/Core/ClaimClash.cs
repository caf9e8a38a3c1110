/*
 * Value records describe each clash at a claimed hook and group a plugin's clashes with its
 * overall risk, comparing the whole clash list by contents.
 */
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// One clash on a claimed hook, attributed to <i>this</i> mod's side and named from the other
/// side too.
/// </summary>
public sealed record ClaimClash(
    ClaimKind Kind,
    PatchRisk Risk,
    string Where,
    string? Mine     = null,        // my side of the clash
    string? Theirs   = null,        // the other side
    string? LastWord = null);       // who has the last word

/// <summary>One plugin: its risk on this machine and every clash it participates in.</summary>
public sealed record ClaimOverlap(
    string Guid,                    // plugin GUID
    PatchRisk Risk,
    IReadOnlyList<ClaimClash> Clashes)
{
    /// <summary>
    /// SequenceEqual compares clashes element by element and in order, so the same clashes in
    /// another order are unequal.
    /// </summary>
    public bool Equals(ClaimOverlap? other) => other is not null
        && Guid == other.Guid && Risk == other.Risk && Clashes.SequenceEqual(other.Clashes);
    /// <summary>
    /// Hashing only Guid stays consistent with Equals, because equal overlaps always share a Guid.
    /// </summary>
    public override int GetHashCode() => Guid.GetHashCode();
}
