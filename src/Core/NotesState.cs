/*
 * Models the release-notes loading stages as a closed set of nested records that the interface can
 * switch on. Most states carry no data; Ready holds the loaded notes and Failed holds a reason
 * string. Ready replaces record equality so that two Ready values match when their lists hold
 * equal notes in the same order.
 */
namespace ModManager.Core;

using System.Collections.Generic;
using System.Linq;

/// <summary>
///   Tracks the lifecycle of release-notes fetching for the UI.
/// </summary>
public abstract record NotesState
{
    /// <summary>
    /// Being private, this constructor lets only the records nested here derive from NotesState, so
    /// no other state can be added from outside.
    /// </summary>
    private NotesState()
    {
    }

    /// <summary>
    ///   Initial state — no fetch has been attempted yet.
    /// </summary>
    public sealed record NotAsked : NotesState;

    /// <summary>
    ///   A fetch is currently in progress.
    /// </summary>
    public sealed record Loading : NotesState;

    /// <summary>
    ///   One or more releases fetched successfully.
    /// </summary>
    /// <param name="Releases">The loaded release notes.</param>
    public sealed record Ready(IReadOnlyList<ReleaseNote> Releases) : NotesState
    {
        /// <summary>
        /// SequenceEqual compares the notes pairwise in order, so the same notes in a different
        /// order are not equal.
        /// </summary>
        public bool Equals(Ready? other) => other != null && Releases.SequenceEqual(other.Releases);

        /// <summary>
        /// Equal sequences always have equal counts, so this hash agrees with Equals, though lists
        /// of the same length all collide.
        /// </summary>
        public override int GetHashCode() => Releases.Count;
    }

    /// <summary>
    ///   Fetch succeeded but no releases were returned for the requested versions.
    /// </summary>
    public sealed record Empty : NotesState;

    /// <summary>
    ///   Another operation (download, update, uninstall, polling) is in progress.
    /// </summary>
    public sealed record Busy : NotesState;

    /// <summary>
    ///   Fetch aborted due to a non-retryable error (hard rate-limit, no changelog, etc.).
    /// </summary>
    /// <param name="Reason">Reason why the fetch could not proceed.</param>
    public sealed record Failed(string Reason) : NotesState;
}
