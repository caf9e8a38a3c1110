/*
 * Maps plugin file paths between the plugins folder and the off folders, keeping the same relative
 * path on both sides. Every check goes through Below, which makes both paths full and tells
 * whether one lies inside the other. OffPath always sends a file to the first off folder, while
 * OnPath accepts a file from any off folder, with the first folder that contains it winning.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Where a plugin's file sits: in the plugins folder, or one of the folders that
/// holds a plugin turned off.
/// </summary>
/// <param name="Plugins">The plugins folder.</param>
/// <param name="OffFolders">The folders that hold a plugin turned off, most current first.</param>
public sealed record PluginFolders(string Plugins, IReadOnlyList<string> OffFolders)
{
    /// <summary>
    /// Whether a path points at a plugin turned on: it sits in the plugins folder.
    /// </summary>
    public bool IsOn(string path) => Below(Plugins, path) is not null;

    /// <summary>
    /// Where a plugin at this path sits when it is turned off: the same name, in the
    /// folder a plugin goes to when it is off. Null when the path is not below the
    /// plugins folder.
    /// </summary>
    public string? OffPath(string path)
    {
        var relative = Below(Plugins, path);

        // OffFolders must hold at least one folder; with an empty list this index throws.
        return relative is null ? null : Path.Combine(OffFolders[0], relative);
    }

    /// <summary>
    /// Where a turned-off plugin at this path sits when it is turned on: the same
    /// name, back in the plugins folder. Null when the path is not a plugin
    /// turned off.
    /// </summary>
    public string? OnPath(string path)
    {
        var relative = OffFolders
            .Select(folder => Below(folder, path))
            .FirstOrDefault(relative => relative is not null);

        return relative is null ? null : Path.Combine(Plugins, relative);
    }

    /// <summary>
    /// The path below a folder, when the path is at or below that folder and is not
    /// the folder itself.
    /// </summary>
    private static string? Below(string folder, string path)
    {
        // Both paths are made full first, so relative input and dot segments are compared against
        // the same base. For example, folder /game/plugins and path /game/plugins/a/b.dll give
        // a/b.dll, while path /game/x.dll gives ../x.dll, which counts as up and so returns null.
        var relative = Path.GetRelativePath(Path.GetFullPath(folder), Path.GetFullPath(path));
        // A rooted result means no relative path exists, as when the two paths lie on different
        // drives.
        var isUp = relative is ".." || relative.StartsWith(".." + Path.DirectorySeparatorChar, StringComparison.Ordinal) || Path.IsPathRooted(relative);

        return relative is "." || isUp ? null : relative;
    }
}
