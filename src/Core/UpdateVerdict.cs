/*
 * Turns the scans of a mod's new release into one of three verdicts: apply it, ask the player
 * about the listed powers, or refuse it with a reason. Judge first checks the release's own DLL
 * and its plugin GUID. It then gathers the powers of the installed and incoming DLLs and keeps
 * those the release newly adds. Any refused power among them rejects the update before the player
 * would be asked.
 */
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Judge a new release of a mod against the powers already installed, and return what to do.
///
/// A new release is read exactly as an addition is (Powers.cs), except that an update is refused
/// outright when what it newly adds is the kind of thing no update is allowed to start doing.
///
/// Only the powers the new release newly adds are weighed against what the player already has, so a
/// mod that drives Windows from its first day does not have to be reinstalled again on its next one.
/// </summary>
public abstract record UpdateVerdict
{
    /// <summary>
    /// Private, so only the records nested here can derive from it, and a switch over Clear,
    /// NeedsApproval and Rejected covers every verdict.
    /// </summary>
    private UpdateVerdict() { }

    /// <summary>
    /// Nothing in the new release needs the player's approval: the update may be applied.
    /// </summary>
    public sealed record Clear : UpdateVerdict;

    /// <summary>
    /// The new release adds powers the player has not approved, listed in <paramref name="NewPowers" />.
    /// </summary>
    public sealed record NeedsApproval(IReadOnlyList<Power> NewPowers) : UpdateVerdict;

    /// <summary>
    /// The new release is not an update this manager will apply at all.
    ///
    /// Named, so the player who sees it knows why: a DLL that will not read, a DLL that belongs to a
    /// different mod, or a power no update is allowed to newly have.
    /// </summary>
    public sealed record Rejected(string Reason) : UpdateVerdict;
}

/// <summary>
/// Decide what a new release is, from the facts alone.
///
/// No filesystem, no network, no clock: given the scans the caller could read, the answer is fixed. That
/// is what lets the decision the manager will not undo be checked in the test project rather than trusted.
/// </summary>
/// <remarks>
/// <para>
/// What counts: the powers of the new release's DLLs less those the installed DLLs already have, plus
/// <see cref="Power.AddsDll" /> where the release brings a DLL the mod did not have before.
/// </para>
/// <para>
/// What is refused outright: a DLL that cannot be read, a DLL that does not hold the mod's plugin under
/// its GUID, and any release that newly has one of the powers no update may start using.
/// </para>
/// </remarks>
public static class UpdateReview
{
    /// <summary>
    /// The powers no mod update is allowed to newly have, whatever the player is asked: starting
    /// programs, loading other code and using the Windows registry.
    /// </summary>
    private static readonly HashSet<Power> Refused = new()
    {
        Power.StartsPrograms,
        Power.LoadsOtherCode,
        Power.Registry,
      };

    /// <param name="guid">The plugin the update is for.</param>
    /// <param name="newModDll">The new release's own DLL for that plugin, scanned.</param>
    /// <param name="installed">Every DLL already on disk for that mod, including the one being replaced.</param>
    /// <param name="incoming">The new release's DLLs, with whether each is one the mod did not have before.</param>
    /// <param name="isWikiRelease">Whether the release comes from the wiki; such a release is applied
    /// without asking, unless it newly has a refused power.</param>
    public static UpdateVerdict Judge(string guid, DllScan newModDll, IEnumerable<DllScan> installed,
                                      IEnumerable<IncomingDll> incoming, bool isWikiRelease)
    {
        // Only these two cases end the judgement early; a read DLL that holds the GUID, or any
        // other kind of scan, falls through to the power check.
        switch (newModDll)
        {
            // Could not read it: never guess what the rest of the release does from this.
            case DllScan.Unreadable u:
                return new UpdateVerdict.Rejected($"its DLL could not be read ({u.Reason})");
            // The comparison is ordinal, so a GUID that differs only in case counts as a different
            // mod: expecting "a.b" and finding "A.B" gives the second text, listing "A.B".
            case DllScan.Read read when !read.PluginGuids.Contains(guid, System.StringComparer.Ordinal):
                return new UpdateVerdict.Rejected(
                  read.PluginGuids.Count == 0
                    ? "its DLL holds no BepInEx plugin"
                    : $"its DLL is a different mod ({string.Join(", ", read.PluginGuids)})");
        }

        // Materialised once because incoming is read twice below, for its powers and for whether
        // any DLL is new.
        var list = incoming.ToList();

        // What the mod already has, against what the release would have; a DLL it did not have before is itself a power.
        var current = installed.SelectMany(scan => scan.Powers);
        // AddsDll is appended at most once, however many DLLs are new: two new DLLs still add one
        // AddsDll, and none adds nothing.
        var next = list.SelectMany(dll => dll.Scan.Powers)
                    .Concat(list.Any(dll => dll.IsNew) ? new[] { Power.AddsDll } : System.Array.Empty<Power>());

        // This list is both checked against the refused set and handed to NeedsApproval, so the
        // player is asked about exactly the powers that passed that check.
        var powers = Powers.Added(current, next);

        // Refused before anything else is judged: an update is never a reason to ask the player for
        // something they were never going to be allowed to say yes to.
        var refused = powers.Where(Refused.Contains).ToList();

        // Every refused power is named, in the order the list holds them: StartsPrograms then
        // Registry gives "it newly starts programs and uses the Windows registry, which no update
        // is allowed to start doing".
        if (refused.Count > 0)
            return new UpdateVerdict.Rejected(
              $"it newly {string.Join(" and ", refused.Select(Describe))}, which no update is allowed to start doing");

        // A wiki release skips only the question, never the refusal above; an empty list gives
        // Clear from any source.
        if (powers.Count > 0 && !isWikiRelease) return new UpdateVerdict.NeedsApproval(powers);
        return new UpdateVerdict.Clear();
    }

    /// <summary>
    /// Judge passes only refused powers here, so each gets its own phrase and the enum-name
    /// fallback is not reached from Judge.
    /// </summary>
    private static string Describe(Power power) => power switch
    {
        Power.StartsPrograms => "starts programs",
        Power.LoadsOtherCode => "loads other code",
        Power.Registry => "uses the Windows registry",
        _ => power.ToString(),
    };
}
