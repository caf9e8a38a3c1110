/*
 * Maps an addon guid and version to folders under one root, lists the stored versions and the
 * files in a folder, and keeps a per-version list of installed paths. That list is written by
 * RecordInstalled as FolderOf(guid, version) plus ".files", and InstalledFiles finds it by
 * scanning the guid folder. The read methods turn any exception into an empty list, while
 * RecordInstalled lets I/O errors reach the caller.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>The standby shelf on disk: one folder per addon, with a folder for each stored version.</summary>
internal sealed class BackupShelf
{
    /// <summary>
    /// The list file sits beside its version folder, not inside it, so FilesIn on that folder never
    /// reports it.
    /// </summary>
    private const string FilesListExtension = ".files";

    private readonly string _root;

    /// <summary>Keyed by the shelf root.</summary>
    public BackupShelf(string root) => _root = root;

    public string FolderOf(string guid, string version)
        => Path.Combine(_root, BackupFolder.Name(guid), BackupFolder.Name(version));

    /// <summary>The versions held here.</summary>
    public IReadOnlyList<string> Versions(string guid)
    {
        var folder = Path.Combine(_root, BackupFolder.Name(guid));
        try
        {
            // Yields folder names only; OfType drops any null name that GetFileName returns.
            return Directory.Exists(folder)
                ? Directory.GetDirectories(folder).Select(Path.GetFileName).OfType<string>().ToList()
                : [];
        }
        catch (Exception)
        {
            return [];
        }
    }

    /// <summary>Every file under a folder, named as it sits below it.</summary>
    public IReadOnlyList<string> FilesIn(string folder)
    {
        try
        {
            // Paths are relative to the folder, so folder/sub/a.dll comes back as sub/a.dll.
            return !Directory.Exists(folder)
                ? []
                : Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                    .Select(path => Path.GetRelativePath(folder, path))
                    .ToList();
        }
        catch (Exception)
        {
            return [];
        }
    }

    /// <summary>The files recorded as installed for this version, or none if no record is found.</summary>
    public IReadOnlyList<string> InstalledFiles(string guid, string version)
    {
        var folder = Path.Combine(_root, BackupFolder.Name(guid));
        try
        {
            // The first match wins, and names are compared through IsSameVersion rather than exact
            // string equality.
            var list = Directory.Exists(folder)
                ? Directory.GetFiles(folder, "*" + FilesListExtension)
                    .FirstOrDefault(list => BackupFolder.IsSameVersion(Path.GetFileNameWithoutExtension(list), version))
                : null;
            return list == null
                ? []
                : File.ReadAllLines(list).Select(line => line.Trim()).Where(line => line.Length > 0).ToList();
        }
        catch (Exception)
        {
            return [];
        }
    }

    /// <summary>Record what an install placed, next to the backups it came from.</summary>
    public void RecordInstalled(string guid, string version, IEnumerable<string> relativePaths)
    {
        var list = FolderOf(guid, version) + FilesListExtension;
        // Creates the guid folder, so this works even before any version folder exists.
        Directory.CreateDirectory(Path.GetDirectoryName(list) ?? ".");
        File.WriteAllLines(list, relativePaths);
    }
}
