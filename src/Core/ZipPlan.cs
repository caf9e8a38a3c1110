/*
 * Checks a mod zip's entry list and maps each file to a full path below the mod's folder, without
 * reading or writing anything. Whole-zip checks run first: entry count, then total unpacked size,
 * then whether the DLL is present. The folder holding the shallowest copy of the DLL becomes the
 * root, and only files under that root are placed. Each placed file must stay inside the folder,
 * have a name Windows keeps as written and not be a program. The first file that fails refuses the
 * whole zip, so a partial list is never returned.
 */
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Where each file of a downloaded mod zip will go inside the mod's own folder. Pure: it touches
/// nothing on disk, so it can be unit-tested.
/// </summary>
public static class ZipPlan
{
    /// <summary>
    /// Limits on what a zip of a mod may hold, so a broken or hostile download cannot fill a disk.
    /// </summary>
    public const int MaxEntries = 100;
    public const long MaxUnpackedBytes = 200L * 1024 * 1024;

    /// <summary>
    /// The files of a zip that install, and where each goes: below <paramref name="modFolder"/>,
    /// relative to the folder in the zip that holds the DLL. Folder entries are skipped. In a shared
    /// folder only the files named after the DLL are taken.
    /// <para>
    /// A zip that cannot be installed answers with why: too many entries, unpacking to too much,
    /// without the DLL, or with a file that would land outside the mod's folder, has a name Windows
    /// would change, or is a program.
    /// </para>
    /// </summary>
    /// <param name="items">The zip's entries; only their names and sizes are read.</param>
    public static (IReadOnlyList<PlacedFile>? Files, string? Reason) Place(
        IReadOnlyList<ZipItem> items, string dllFileName, string modFolder, bool isSharedFolder)
    {
        if (items.Count > MaxEntries)
        {
            return (null, "the zip has more than " + MaxEntries + " files");
        }
        // A negative length counts as 0, so it cannot offset other entries. For example, entries
        // of 150 MB and 60 MB sum to 210 MB, which is over 200 MB, so the zip is refused.
        long unpacked = items.Sum(item => Math.Max(0L, item.Length));
        if (unpacked > MaxUnpackedBytes)
        {
            return (null, "the zip unpacks to more than " + MaxUnpackedBytes / 1024 / 1024 + " MB");
        }
        // Backslashes become slashes so that zips written with either separator read the same way.
        // Names ending in a slash are folder entries and are dropped.
        List<(ZipItem Item, string Path)> files = items.Select(item => (item, item.FullName.Replace('\\', '/')))
            .Where(file => !file.Item2.EndsWith("/", StringComparison.Ordinal))
            .ToList();
        // Of all files whose name matches the DLL's name, ignoring case, the one with the fewest
        // slashes wins. Given Mod/Foo.dll and Mod/old/Foo.dll, Mod/Foo.dll is chosen; on a tie the
        // stable ordering keeps zip order.
        string? dll = files.Select(file => file.Path)
            .Where(path => string.Equals(LastPart(path), dllFileName, StringComparison.OrdinalIgnoreCase))
            .OrderBy(path => path.Count(c => c == '/'))
            .FirstOrDefault();
        if (dll == null)
        {
            return (null, "the zip does not hold " + dllFileName);
        }
        // Cutting the file name off the DLL's path keeps the trailing slash, so Mod/Foo.dll gives
        // Mod/. A DLL at the zip's top level gives an empty root, which every file matches.
        string root = dll[..^LastPart(dll).Length];
        var target = Path.GetFullPath(modFolder);
        string name = Path.GetFileNameWithoutExtension(dllFileName);
        var placements = new List<PlacedFile>();
        // The match is ordinal, so it is case-sensitive. Files outside the root are skipped
        // silently rather than refused.
        foreach ((ZipItem item, var path) in files.Where(file => file.Path.StartsWith(root, StringComparison.Ordinal)))
        {
            var relative = path[root.Length..];
            // In a shared folder, files not named after the DLL are skipped, not refused. The
            // checks below still apply to the files that are kept.
            if (isSharedFolder && !IsNamedAfter(relative, name))
            {
                continue;
            }
            // GetFullPath resolves .. segments. An entry such as ../x therefore ends up outside
            // the target, where IsBelow catches it.
            string destination = Path.GetFullPath(Path.Combine(target, relative.Replace('/', Path.DirectorySeparatorChar)));
            if (!IsBelow(target, destination))
            {
                return (null, "the zip has a file that would land outside the mod's folder: " + item.FullName);
            }
            if (HasBadName(relative))
            {
                return (null, "the zip has a file name Windows would change or read differently: " + item.FullName);
            }
            if (IsProgram(relative))
            {
                return (null, "the zip holds a program file, which is never installed: " + item.FullName);
            }
            placements.Add(new(item.FullName, destination));
        }
        return (placements, null);
    }

    /// <summary>
    /// Extensions of files that could be run, or opened by the shell; a zip holding one is refused
    /// by <see cref="Place"/>.
    /// </summary>
    static readonly string[] ProgramExtensions =
    {
        ".exe", ".com", ".scr", ".pif", ".cpl",
        ".bat", ".cmd", ".ps1", ".psm1", ".psd1", ".ps1xml",
        ".vb", ".vbs", ".vbe", ".js", ".jse", ".ws", ".wsf", ".wsh", ".hta",
        ".msi", ".msp", ".mst", ".msc", ".jar",
        ".lnk", ".url", ".scf", ".inf", ".reg", ".chm",
        ".application", ".appref-ms", ".gadget", ".settingcontent-ms",
    };

    /// <summary>
    /// Only the last extension counts, compared in lower case. So a.EXE is a program, but a.exe.txt
    /// is not.
    /// </summary>
    static bool IsProgram(string relative) => ProgramExtensions.Contains(Path.GetExtension(relative).ToLowerInvariant());

    /// <summary>The part of a slashed path after its last slash: its file name.</summary>
    static string LastPart(string path) => path[(path.LastIndexOf('/') + 1)..];

    /// <summary>The characters Windows rejects in a file name.</summary>
    static readonly char[] BadNameCharacters = { ':', '*', '?', '"', '<', '>', '|' };

    /// <summary>A <c>.</c> or a space at the end of a path segment is stripped by Windows: <c>a.</c> is <c>a</c>.</summary>
    static bool HasBadName(string relative) =>
        relative.Split('/').Any(part =>
            part.EndsWith(".", StringComparison.Ordinal) || part.EndsWith(" ", StringComparison.Ordinal) ||
            part.IndexOfAny(BadNameCharacters) >= 0);

    /// <summary>The extensions a file taken from a shared folder may have.</summary>
    static readonly string[] SameNameExtensions = { ".dll", ".pdb", ".xml" };

    /// <summary>
    /// Whether a file of a shared folder belongs to the mod: at the folder's root, named after the
    /// DLL, with one of <see cref="SameNameExtensions"/>.
    /// </summary>
    static bool IsNamedAfter(string relative, string baseName) =>
        !relative.Contains('/') &&
        string.Equals(Path.GetFileNameWithoutExtension(relative), baseName, StringComparison.OrdinalIgnoreCase) &&
        SameNameExtensions.Contains(Path.GetExtension(relative).ToLowerInvariant());

    /// <summary>
    /// Whether <paramref name="target"/> sits below <paramref name="folder"/>, rather than being the
    /// folder itself, above it, or elsewhere.
    /// </summary>
    internal static bool IsBelow(string folder, string target)
    {
        // GetRelativePath returns "." for the folder itself and a path starting with .. when the
        // target is above or beside it. It returns a rooted path when the target is on another
        // drive. For C:\m and C:\m\a\b.dll the result is a\b.dll, so the target is below. A name
        // like ..foo passes, because it does not start with .. followed by a separator.
        var from = Path.GetRelativePath(folder, target);
        return from != "." && from != ".." && !from.StartsWith(".." + Path.DirectorySeparatorChar, StringComparison.Ordinal) &&
               !Path.IsPathRooted(from);
    }
}
