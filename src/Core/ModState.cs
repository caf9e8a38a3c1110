/*
 * Models a mod's menu state as a closed set of three records, and only Loaded carries the settings
 * list.
 */
using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>
/// Where a mod's game is, as far as the menu is concerned.
/// </summary>
public abstract record ModState
{
    /// <summary>
    /// Private, so only the nested records can derive from ModState.
    /// </summary>
    private ModState()
    {
    }

    /// <summary>
    /// The mod's game is loaded and it has published its settings.
    /// </summary>
    public sealed record Loaded(IReadOnlyList<Setting> Settings) : ModState;

    /// <summary>
    /// The mod's game was not loaded.
    /// </summary>
    public sealed record NotLoaded : ModState;

    /// <summary>
    /// The mod is switched off.
    /// </summary>
    public sealed record Off : ModState;
}
