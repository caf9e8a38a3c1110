/*
 * Decides a loaded mod's switch by first finding, through repeated scans, every plugin that would
 * stop with it, then locking the switch when the mod manager is the target or is among those
 * plugins. HoldWhileFilesChange runs on the result afterwards, freezing an allowed switch while
 * files change and passing any other kind through untouched.
 */
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Works out the switch of a mod from the plugins the game loaded.
/// </summary>
public static class SwitchPlanner
{
    /// <summary>
    /// The switch of one loaded mod.
    /// </summary>
    /// <param name="target">The mod whose switch this is.</param>
    /// <param name="plugins">What the game loaded.</param>
    /// <param name="selfGuid">The mod manager's own guid.</param>
    /// <param name="isOnNextStart">Whether the files put this mod on for the next start.</param>
    public static ModSwitch ForLoaded(PluginNode target, IReadOnlyList<PluginNode> plugins, string selfGuid, bool isOnNextStart)
    {
        var stops = StopsWith(target, plugins);
        // The names are sorted ignoring case, so the list reads the same whatever order the
        // plugins were loaded in.
        var alsoStops = stops.Select(plugin => plugin.Name).OrderBy(name => name, System.StringComparer.OrdinalIgnoreCase).ToList();

        // The target is checked before the chain, so the manager itself comes out as IsModManager
        // even when nothing else depends on it.
        if (target.Guid == selfGuid)
            return new ModSwitch.Locked(IsModManager: true, alsoStops);

        if (stops.Any(plugin => plugin.Guid == selfGuid))
            return new ModSwitch.Locked(IsModManager: false, alsoStops);

        return new ModSwitch.Allowed(isOnNextStart, alsoStops);
    }

    /// <summary>
    /// Holds an allowed switch while an install is under way or done, or a
    /// rollback is done. Any other switch is returned as it is.
    /// </summary>
    public static ModSwitch HoldWhileFilesChange(ModSwitch modSwitch, InstallState install, RollbackState rollback)
    {
        if (modSwitch is ModSwitch.Allowed allowed
            && (install is InstallState.Installing or InstallState.Installed || rollback is RollbackState.Done))
        {
            return new ModSwitch.Held(allowed.IsOnNextStart);
        }

        return modSwitch;
    }

    /// <summary>
    /// Every loaded plugin that stops once <paramref name="target"/> has been
    /// turned off: the ones that hard-depend on it and the ones shipped in its file.
    /// </summary>
    public static IReadOnlyList<PluginNode> StopsWith(PluginNode target, IReadOnlyList<PluginNode> plugins)
    {
        // The target seeds the list, so the first pass finds the plugins that need it directly.
        var stopped = new List<PluginNode> { target };
        var grew = true;

        // Each pass adds the plugins that need anything already stopped, which follows chains to
        // any depth, and the loop ends after a pass adds nothing. For example, if B hard-depends
        // on target A and C on B, pass one adds B, pass two adds C and pass three adds none.
        while (grew)
        {
            var more = plugins
                .Where(plugin => stopped.All(stoppedPlugin => stoppedPlugin.Guid != plugin.Guid)
                    && stopped.Any(stoppedPlugin => Needs(plugin, stoppedPlugin)))
                .ToList();

            stopped.AddRange(more);
            grew = more.Count > 0;
        }

        // Skip(1) drops the seeded target, so the result holds only the other plugins.
        return stopped.Skip(1).ToList();
    }

    /// <summary>
    /// Plugins that share a file stop together, because turning one off moves the whole file; file
    /// names are compared ignoring case.
    /// </summary>
    private static bool Needs(PluginNode plugin, PluginNode stopped)
        => plugin.HardDependencies.Contains(stopped.Guid)
            || string.Equals(plugin.File, stopped.File, System.StringComparison.OrdinalIgnoreCase);
}
