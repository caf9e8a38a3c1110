/*
 * Immutable records carrying Browse-tab cards, their missing dependencies, Index install targets
 * and staged install contents; they change only through init setters or with-expressions.
 */
using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>One card on the Browse tab, with its catalogue details, support level,
/// install state and missing dependencies.</summary>
public sealed record BrowseMod(
    string Key, string? Name, string? Summary, string? Author,
    string? Version, string? UpdatedAt, int Endorsements, int Downloads,
    string? Thumbnail, int? NexusId, string? Guid, BrowseSupport Support)
{
    /// <summary>
    /// Cards created without an install state hold InstallState.None, a fresh instance for each
    /// card.
    /// </summary>
    public InstallState Install { get; init; } = new InstallState.None();
    /// <summary>
    /// Defaults to a shared empty array, so readers can iterate without a null check; record
    /// equality compares this list by reference, not by its contents.
    /// </summary>
    public IReadOnlyList<BrowseNeed> Needs { get; init; } = System.Array.Empty<BrowseNeed>();
    /// <summary>
    /// False unless set when the card is created.
    /// </summary>
    public bool IsFresh { get; init; }
}

/// <summary>A dependency that isn't on the install, by name and optional Nexus id.</summary>
public sealed record BrowseNeed(string Name, int? NexusId);

/// <summary>One install target taken from the Index: its guid, display name, DLL,
/// the release entry it comes from and an optional GitHub location.</summary>
public sealed record FreshTarget(
    string Guid, string Name, string Dll, IndexRelease WikiCopy, string? GitHub);

/// <summary>One staged fresh-data release: the files to drop, and what they need.</summary>
public sealed record FreshInstall(IReadOnlyList<string> Files, IReadOnlyList<string> Needs);
