/*
 * Models the troubleshooting screen's state as a closed family of immutable records, one per
 * situation the screen can show. A consumer picks what to draw by matching on the concrete case,
 * and each case carries only the mod-name lists and flags that situation needs. Record equality
 * compares these lists by reference, not by contents. Round pairs its Off list with the Suspects
 * count so progress can read as Off of Suspects.
 */
using System.Collections.Generic;
namespace ModManager.Core;

/// <summary>What the set-based settle screen needs to draw — plain
/// data, no engine internals. Built by the Service from a snapshot +
/// state.</summary>
public abstract record PlanView
{
    /// <summary>
    /// Because this constructor is private, only the records nested here can derive from PlanView.
    /// The cases below are therefore the complete set, and a switch over them has no outside
    /// variants to handle.
    /// </summary>
    private PlanView() { }

    /// <summary>Nothing to show (no settle in progress, or the plan
    /// hasn't loaded yet) — the screen self-disables.</summary>
    public sealed record None : PlanView;

    /// <summary>A safe set is running, nothing has crashed — it will
    /// finish on its own.</summary>
    public sealed record SafeSet(IReadOnlyList<string> Off) : PlanView;

    /// <summary>The server is up on the whole safe set — the player
    /// confirms it holds, or reports a crash to start bisecting.</summary>
    public sealed record SafeNow(IReadOnlyList<string> Off) : PlanView;

    /// <summary>A bisection round is running (or a shorter bracket
    /// confirm is pending): `Off` is what's being switched off, of
    /// `Suspects` total. `IsTest` distinguishes a narrowing round from
    /// the shorter confirm of the last round's bracket. `HasCrashed`
    /// flips once a crash was reported — the screen switches from the
    /// Crashed/Stable prompt to a passive progress line. `IsRunning` is
    /// false while the server is down between rounds — the seconds-
    /// remaining countdown disables then, which otherwise reads as
    /// ticking into a phantom timeout.
    /// </summary>
    public sealed record Round(
        int Number,
        IReadOnlyList<string> Off,
        int Suspects,
        bool IsTest,
        bool IsRunning,
        bool HasCrashed) : PlanView;

    /// <summary>The culprit set is isolated: `Culprit` is the blame,
    /// `AlsoOff` the rest (already verified safe together).</summary>
    public sealed record Found(
        IReadOnlyList<string> Culprit,
        IReadOnlyList<string> AlsoOff) : PlanView;

    /// <summary>Search ended without isolating one culprit set (impact
    /// spread wider than the probe window).</summary>
    public sealed record NotFound : PlanView;

    /// <summary>The Revert Stop button was pressed (via siren) while a
    /// plan was running — both Stop flows land here: a safe set stopped
    /// on its own, or an in-flight search abandoned. `WasSearch` picks
    /// the headline copy (abandoned-search wording differs from a plain
    /// safe-set stop).</summary>
    public sealed record Stopped(bool WasSearch) : PlanView;
}
