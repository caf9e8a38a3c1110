/*
 * Decides from a setting's tags whether a change takes effect right away, after a restart, or
 * unknown. Only string tags are read; the restart tag wins over the live tag, and being watched
 * counts as live.
 */
namespace ModManager.Core;

/// <summary>
/// Whether a setting takes effect right away or only after the game starts again.
/// </summary>
/// <remarks>
/// The answer comes from the tags a mod puts on the setting.
/// </remarks>
public static class ApplyModes
{
    /// <summary>The tag a mod uses to say a setting takes effect right away.</summary>
    public const string LiveTag = "ModManager.Live";

    /// <summary>The tag a mod uses to say a setting takes effect only after a restart.</summary>
    public const string RestartTag = "ModManager.Restart";

    /// <summary>
    /// What a setting says happens when it is changed, with the tags as the game gave
    /// them. A setting that says neither is live when it is watched, and unknown otherwise.
    /// </summary>
    /// <param name="isWatched">Whether this setting is one the game tells apart live.</param>
    public static ApplyMode ForSetting(IEnumerable<object> tags, bool isWatched)
    {
        // A null tag list is treated as empty, and non-string tags are ignored.
        var given = (tags ?? []).OfType<string>().ToList();
        // Restart is checked first, so a setting tagged both ways is treated as needing a restart.
        if (given.Contains(RestartTag))
            return ApplyMode.Restart;
        if (given.Contains(LiveTag) || isWatched)
            return ApplyMode.Live;
        return ApplyMode.Unknown;
    }
}
