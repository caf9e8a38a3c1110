/*
 * Models a mod's install progress as a closed family of records, so each state can carry its own
 * data: the installed tag, the tag and powers awaiting approval, or a readable failure or refusal
 * reason. Callers tell the states apart by their type and compare them by value.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Where a mod is in being put on a computer.
///
/// A record is used rather than an enum so a state can say *why*: a refusal is not a colour,
/// and "it has an offer waiting" is not a heading, they are the reason it is there.
/// </summary>
public abstract record InstallState
{
    /// <summary>
    /// The private constructor lets only the nested records derive from this one, so these six
    /// cases are the only states there can be.
    /// </summary>
    private InstallState() { }

    /// <summary>Nothing in progress and nothing settled: the settling pass has not looked yet.</summary>
    public sealed record None : InstallState;

    /// <summary>Being taken off GitHub and written into BepInEx.</summary>
    public sealed record Installing : InstallState;

    /// <summary>On this computer, at the release <c>Tag</c>.</summary>
    public sealed record Installed(string Tag) : InstallState;

    /// <summary>
    /// A release <c>Tag</c> that asks for powers the installed copy does not have.
    /// </summary>
    public sealed record NeedsApproval(string Tag, IReadOnlyList<Power> NewPowers) : InstallState
    {
        /// <summary>
        /// Two approvals are the same when they name the same tag and the same new powers, in order.
        /// </summary>
        public bool Equals(NeedsApproval? other) =>
            other != null &&
            Tag == other.Tag &&
            NewPowers.SequenceEqual(other.NewPowers);

        /// <summary>
        /// Hashing by Tag alone stays consistent with Equals, since equal approvals always share a
        /// tag; two approvals with the same tag but different powers only share a hash bucket.
        /// </summary>
        public override int GetHashCode() => Tag.GetHashCode();
    }

    /// <summary>Taking it was not possible, and said why in a sentence that can be read out.</summary>
    public sealed record Failed(string Reason) : InstallState;

    /// <summary>Acting on it was refused, with the reason.</summary>
    public sealed record Refused(string Reason) : InstallState;
}
