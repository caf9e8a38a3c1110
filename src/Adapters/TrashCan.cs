/*
 * Moves a mod's DLL and optional settings file into a per-item folder under the trash root, next
 * to an item.json record, and can move them back or delete whole folders. Put and Restore refuse
 * paths outside the home folders and go through Move. Move undoes completed moves on failure and
 * raises TrashPartial when it cannot undo them all. Items read from disk are cached until a change
 * drops the cache, and ids touched this run are tracked so that Empty spares them.
 */
namespace ModManager.Adapters;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Core;

// Manager-owned copies of mods that have been moved out of their folders
internal sealed class TrashCan
{
    private const int MaxItems = 500;

    private readonly string _root;
    private readonly IReadOnlyList<string> _homes;
    private readonly Action<string> _log;
    private readonly Action<string, string> _move;
    /// <summary>
    /// Ids of items trashed, or left half-moved, during this run; Empty never deletes their
    /// folders.
    /// </summary>
    private readonly HashSet<string> _thisSession = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Keys of problems already logged, so each folder's or the root's read failure is logged once.
    /// </summary>
    private readonly HashSet<string> _reported = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Cached result of Read; set to null after each change so that the next Items call reads the
    /// disk again.
    /// </summary>
    private IReadOnlyList<TrashItem>? _items;

    public TrashCan(string root, IReadOnlyList<string> homes, Action<string> log,
        Action<string, string>? move = null)
    {
        _root = root;
        _homes = homes;
        _log = log;
        _move = move ?? ((from, to) => File.Move(from, to));
    }

    public IReadOnlyList<TrashItem> Items() => _items ??= Read();

    // Whether the item was put in the trash, or left there by a part-way failure, during this run
    public bool IsThisSession(string id) => _thisSession.Contains(id);

    public string StoredPath(TrashItem item, TrashFile file) => Path.Combine(_root, item.Id, file.Stored);

    public TrashItem Put(string guid, string name, string version, string dll, string? settings)
    {
        var at = DateTime.UtcNow;
        var id = TrashItem.IdFor(guid, at);
        // Two items for the same guid at the same timestamp get the suffixes -2, -3 and so on, up
        // to the first free folder name.
        for (var n = 2; Directory.Exists(Path.Combine(_root, id)); n++) id = TrashItem.IdFor(guid, at) + "-" + n;
        var files = new List<TrashFile> { new(Path.GetFullPath(dll), Path.GetFileName(dll), false) };
        if (settings != null) files.Add(new TrashFile(Path.GetFullPath(settings), Path.GetFileName(settings), true));
        // Every source is checked before anything is written, so a refused path leaves no folder
        // behind.
        foreach (var file in files)
            if (!IsHome(file.From)) throw new IOException(file.From + " is not in the plugins, turned-off plugins or config folder");
        var item = new TrashItem(id, guid, name, version, at, files);
        var folder = Path.Combine(_root, id);
        Directory.CreateDirectory(folder);
        // The record is written before any file moves, so a folder left by a partial failure still
        // says where its files came from.
        File.WriteAllText(Path.Combine(folder, "item.json"), item.ToJson());
        try
        {
            Move(files.Select(file => (from: file.From, to: StoredPath(item, file))).ToList(), () => DeleteQuietly(folder));
        }
        catch (TrashPartial e)
        {
            // The rethrown exception carries the item so the caller can tell what was left in the
            // trash.
            _thisSession.Add(id);
            throw new TrashPartial(e.Message, e.InnerException!, item);
        }
        _thisSession.Add(id);
        _items = null;
        return item;
    }

    public void Restore(TrashItem item)
    {
        // A file already at its home with no stored copy is skipped; a file found in both places
        // throws TrashTaken before anything moves.
        var needed = new List<TrashFile>();
        foreach (var file in item.Files)
        {
            if (!IsHome(file.From)) throw new IOException(file.From + " is not in the plugins, turned-off plugins or config folder");
            var stored = File.Exists(StoredPath(item, file));
            if (File.Exists(file.From))
            {
                if (stored) throw new TrashTaken(file.From);
            }
            else
            {
                if (!stored) throw new IOException(file.Stored + " is no longer in the trash");
                needed.Add(file);
            }
        }
        try
        {
            Move(needed.Select(file => (from: StoredPath(item, file), to: file.From)).ToList(), () => { });
        }
        catch (TrashPartial)
        {
            // Some files are back and the folder still holds their copies: forgetting the item
            // because something later on failed would lose that file from the record
            _thisSession.Add(item.Id);
            throw;
        }
        // The item's folder is removed only once no stored copy of any of its files remains.
        if (item.Files.All(file => !File.Exists(StoredPath(item, file)))) DeleteQuietly(Path.Combine(_root, item.Id));
        _thisSession.Remove(item.Id);
        _items = null;
    }

    // Deletes every folder in the trash except those of this run; a folder that holds files but
    // no readable record is left as it is
    public (int deleted, int kept, IReadOnlyList<string> failed) Empty()
    {
        var names = Items().ToDictionary(item => item.Id, item => item.Name, StringComparer.OrdinalIgnoreCase);
        var deleted = 0;
        var failed = new List<string>();
        foreach (var folder in Folders().Where(folder => !_thisSession.Contains(Path.GetFileName(folder))))
        {
            var id = Path.GetFileName(folder);
            if (!names.ContainsKey(id) && HoldsFiles(folder))
            {
                // Deleting it because its record could not be read would lose it for good
                _log("left in the trash, since it holds files but no record that can be read: " + folder);
                continue;
            }
            try
            {
                Directory.Delete(folder, true);
                // Only folders with a readable record count as deleted; empty folders without a
                // record are removed but not counted.
                if (names.ContainsKey(id)) deleted++;
                _log("emptied from the trash: " + id);
            }
            catch (Exception ex)
            {
                failed.Add(names.TryGetValue(id, out var name) ? name : id);
                _log("could not delete " + folder + ": " + ex.Message);
            }
        }
        _items = null;
        // The kept count is the number of ids marked this run, whether or not each one still has a
        // folder.
        return (deleted, _thisSession.Count, failed);
    }

    private IReadOnlyList<TrashItem> Read()
    {
        var items = new List<TrashItem>();
        foreach (var folder in Folders())
        {
            var id = Path.GetFileName(folder);
            var json = Path.Combine(folder, "item.json");
            TrashItem? item = null;
            try
            {
                if (File.Exists(json)) item = TrashItem.FromJson(id, File.ReadAllText(json));
            }
            catch (Exception ex)
            {
                // The newline-suffixed key keeps a read failure's log entry apart from the
                // missing-record entry for the same folder.
                if (_reported.Add(id + "\nread")) _log("could not read " + json + ": " + ex.Message);
                continue;
            }
            if (item != null) items.Add(item);
            else if (_reported.Add(id)) _log("the trash folder " + folder + " is not shown: it has no record of a mod's files that can be read");
        }
        // Newest first, ties broken by id, and at most 500 items are listed; older ones stay on
        // disk but are absent from Items.
        return items.OrderByDescending(item => item.TrashedUtc).ThenBy(item => item.Id, StringComparer.Ordinal).Take(MaxItems).ToList();
    }

    private IEnumerable<string> Folders()
    {
        try
        {
            return Directory.Exists(_root) ? Directory.GetDirectories(_root) : Array.Empty<string>();
        }
        catch (Exception ex)
        {
            if (_reported.Add("\nroot")) _log("could not read the trash folder " + _root + ": " + ex.Message);
            return Array.Empty<string>();
        }
    }

    // Moves the files in order; on a failure the moves already done are put back, and if that
    // does not succeed for all of them the failure is reported as partial
    private void Move(IReadOnlyList<(string from, string to)> moves, Action cleanUp)
    {
        var done = new List<(string from, string to)>();
        try
        {
            foreach (var (from, to) in moves)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(to) ?? ".");
                _move(from, to);
                done.Add((from, to));
            }
        }
        catch (Exception failure)
        {
            var back = true;
            // Completed moves are undone newest first, each moving the destination back to its
            // source.
            foreach (var (from, to) in done.AsEnumerable().Reverse())
            {
                try
                {
                    _move(to, from);
                }
                catch (Exception rollback)
                {
                    back = false;
                    _log("could not move " + to + " back to " + from + ": " + rollback.Message);
                }
            }
            if (!back)
            {
                // A partial rollback changes what is on disk, so the cache is dropped.
                _items = null;
                throw new TrashPartial(failure.Message, failure);
            }
            // Clean-up runs only after every completed move was undone, and the original exception
            // is then rethrown unchanged.
            cleanUp();
            throw;
        }
    }

    private static bool HoldsFiles(string folder)
    {
        try
        {
            return Directory.EnumerateFiles(folder, "*", SearchOption.AllDirectories)
                .Any(file => !string.Equals(Path.GetFileName(file), "item.json", StringComparison.OrdinalIgnoreCase));
        }
        catch (Exception)
        {
            // A folder that cannot be listed is treated as holding files, so Empty leaves it
            // alone.
            return true;
        }
    }

    private bool IsHome(string path) => _homes.Any(home => IsBelow(home, path));

    /// <summary>
    /// Example: folder C:\g\plugins with path C:\g\plugins\a.dll gives a.dll, which is below it;
    /// C:\g\other\a.dll gives ..\other\a.dll and the folder itself gives ".", neither of them
    /// below. A path on another drive comes back rooted and is rejected.
    /// </summary>
    private static bool IsBelow(string folder, string path)
    {
        var relative = Path.GetRelativePath(Path.GetFullPath(folder), Path.GetFullPath(path));
        return relative != "." && relative != ".." && !relative.StartsWith(".." + Path.DirectorySeparatorChar, StringComparison.Ordinal) && !Path.IsPathRooted(relative);
    }

    private static void DeleteQuietly(string folder)
    {
        try { Directory.Delete(folder, true); } catch (Exception) { }
    }
}

/// <summary>
/// Thrown by Restore when a file is both at its home and in the trash; Path is that home location.
/// </summary>
internal sealed class TrashTaken : IOException
{
    public TrashTaken(string path) : base("a file is already at " + path) => Path = path;

    public string Path { get; }
}

/// <summary>
/// Thrown when a move failed and not every completed move could be undone; Item is set only when
/// Put rethrows it.
/// </summary>
internal sealed class TrashPartial : IOException
{
    public TrashPartial(string message, Exception inner, TrashItem? item = null) : base(message, inner) => Item = item;

    public TrashItem? Item { get; }
}
