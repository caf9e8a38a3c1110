/*
 * Models a mod's on/off switch as a closed set of records, so callers can match on the kind and
 * read only the data that kind carries. Locked and Allowed both carry the names of other loaded
 * mods that stop along with the target, while Held keeps the next-start setting it froze.
 */
using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>
/// What the switch of a mod lets you do.
/// </summary>
public abstract record ModSwitch
{
    /// <summary>
    /// The private constructor lets only the nested records derive, so code matching on a ModSwitch
    /// never meets a kind outside this set.
    /// </summary>
    private ModSwitch()
    {
    }

    /// <summary>
    /// The switch cannot be turned: the mod is the mod manager itself, or the mod
    /// manager stops along with it.
    /// </summary>
    public sealed record Locked(bool IsModManager, IReadOnlyList<string> NeededBy) : ModSwitch;

    /// <summary>
    /// An ordinary switch for the next start; turning it off also stops the
    /// loaded mods named here.
    /// </summary>
    public sealed record Allowed(bool IsOnNextStart, IReadOnlyList<string> AlsoStops) : ModSwitch;

    /// <summary>
    /// Held where it is while the mod manager is changing files.
    /// </summary>
    public sealed record Held(bool IsOnNextStart) : ModSwitch;

    /// <summary>
    /// The switch cannot be used.
    /// </summary>
    public sealed record Unavailable : ModSwitch;

    /// <summary>
    /// The mod was uninstalled; its archive is kept under the trash id.
    /// </summary>
    public sealed record Uninstalled(string TrashId) : ModSwitch;
}
