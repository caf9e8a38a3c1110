/*
 * Scans the BepInEx plugins, patchers and config folders into an InstallScan, reusing cached
 * per-file results. Scan runs under one lock, so the background warm-up and later listings share
 * both caches and the once-only report set without racing; the warm-up's result is thrown away and
 * only fills the caches. A cached entry is reused only while the file's size and last write time
 * both still match. Every folder or file failure becomes an empty result plus at most one logged
 * message per key.
 */
using ModManager.Core;

namespace ModManager.Adapters;

/// Reads the BepInEx folder for the diagnostics' install checks, caching each file's read by
/// path, size and time so a scan never repeats it; reading a plugin DLL is a scan of the whole
/// file, so doing that on every check to everything would stretch into a noticeable hiccup once
/// there are many mods.
internal sealed class InstallScanner
{
    private readonly string _bepInEx;
    private readonly string _plugins;
    private readonly string _patchers;
    private readonly string _config;
    private readonly Action<string> _log;
    private readonly object _gate = new();
    /// <summary>
    /// Keys carry a kind prefix (read/, hash/, files/, folders/), so a path that fails both to hash
    /// and to read is reported once for each.
    /// </summary>
    private readonly HashSet<string> _reported = new(StringComparer.Ordinal);
    /// <summary>
    /// Keyed by full path ignoring case; Hash is null when the file could not be hashed.
    /// </summary>
    private readonly Dictionary<string, (long Size, DateTime Time, string? Hash,
        IReadOnlyList<string> Guids)> _plugin = new(StringComparer.OrdinalIgnoreCase);
    private readonly Dictionary<string, (long Size, DateTime Time,
        IReadOnlyList<string> Guids)> _patcher = new(StringComparer.OrdinalIgnoreCase);

    public InstallScanner(string bepInEx, string plugins, string patchers, string config, Action<string> log)
    {
        _bepInEx = bepInEx;
        _plugins = plugins;
        _patchers = patchers;
        _config = config;
        _log = log;
    }

    /// Reads the plugin and patcher folders on a thread of their own, so the first look at them
    /// is already done by the time a diagnostics listing needs them.
    public void StartWarmUp()
    {
        var thread = new Thread(() =>
        {
            // Exceptions are caught here because one escaping a background thread would end the
            // process.
            try { Scan("", Array.Empty<string>(), Array.Empty<string>()); }
            catch (Exception error) { _log("could not look at the BepInEx folder for the health check: " + error.Message); }
        })
        { IsBackground = true, Priority = ThreadPriority.BelowNormal, Name = "Mod Manager health check" };
        thread.Start();
    }

    public InstallScan Scan(string bepInExVersion, IEnumerable<string> settingsInUse, IEnumerable<string> otherGuids)
    {
        lock (_gate)
        {
            // Plugin DLLs are searched in every subfolder, and patchers also use Files' default of
            // all subfolders; config files are taken only from the top of the config folder.
            List<FoundDll> dlls = Files(_plugins, "*.dll", SearchOption.AllDirectories).Select(PluginDll).ToList();
            IEnumerable<string> patcherGuids = Files(_patchers, "*.dll").SelectMany(PatcherGuids);
            List<string> pluginFolders = Folders(_plugins).Select(Relative).ToList();
            List<string> configFiles = Files(_config, "*.cfg", SearchOption.TopDirectoryOnly).Select(Path.GetFileName).OfType<string>().ToList();
            // Only the bare file names of the settings in use are kept, matching the names in
            // configFiles.
            List<string> keep = settingsInUse.Select(Path.GetFileName).OfType<string>().ToList();
            // patcherGuids is a lazy query, and this ToList runs it inside the lock, where the
            // patcher cache is read and written.
            return new InstallScan(bepInExVersion, dlls, pluginFolders, configFiles, keep,
                patcherGuids.Concat(otherGuids).ToList());
        }
    }

    private FoundDll PluginDll(string path)
    {
        (long size, DateTime time) = Stamp(path);
        // A DLL replaced by an update of another size, or rewritten with a new write time, is
        // hashed and read again; an unchanged one costs only the FileInfo lookup.
        if (!_plugin.TryGetValue(path, out var entry) || entry.Size != size || entry.Time != time)
            _plugin[path] = entry = (size, time, HashOf(path),
                Read(path, PluginFileReader.Read).Select(plugin => plugin.Guid).ToList());
        return new FoundDll(Relative(path), entry.Hash, entry.Guids);
    }

    private IReadOnlyList<string> PatcherGuids(string path)
    {
        (long size, DateTime time) = Stamp(path);
        if (!_patcher.TryGetValue(path, out var entry) || entry.Size != size || entry.Time != time)
            _patcher[path] = entry = (size, time, Read(path, PluginFileReader.PatcherGuids));
        return entry.Guids;
    }

    /// Reads one file; a file that cannot be read (another process holds it, or its mod's
    /// install is still in progress) is reported once, no matter how many times the listing is
    /// built or refreshed, and counts as nothing found.
    private IReadOnlyList<T> Read<T>(string path, Func<string, IReadOnlyList<T>> read)
    {
        try { return read(path); }
        catch (Exception error)
        {
            ReportOnce("read/" + path, "the health check could not read " + path + ": " + error.Message);
            return Array.Empty<T>();
        }
    }

    /// A SHA-256 of the whole file, so lib copies at different versions are recognised apart.
    private string? HashOf(string path)
    {
        try
        {
            using FileStream stream = new(path, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Write | FileShare.Delete);
            return Sha256Text.Of(stream);
        }
        catch (Exception error)
        {
            ReportOnce("hash/" + path, "the health check could not read " + path + ": " + error.Message);
            return null;
        }
    }

    private static (long Size, DateTime Time) Stamp(string path)
    {
        // A file whose stamp cannot be read gets (-1, MinValue); a later failure matches that
        // stamp and reuses the cached entry instead of reading again.
        try { FileInfo info = new(path); return (info.Length, info.LastWriteTimeUtc); }
        catch (Exception) { return (-1, DateTime.MinValue); }
    }

    /// Lists a folder's files, treating a folder that cannot be listed as nothing found
    /// (reported once, like the file reads).
    private IEnumerable<string> Files(string folder, string pattern, SearchOption search = SearchOption.AllDirectories)
    {
        // ToList runs the enumeration inside the try, so errors raised while walking the folder
        // are caught here rather than in the caller.
        try { return Directory.Exists(folder) ? Directory.EnumerateFiles(folder, pattern, search).ToList() : Array.Empty<string>(); }
        catch (Exception error) { ReportOnce("files/" + folder, "the health check could not list " + folder + ": " + error.Message); return Array.Empty<string>(); }
    }

    /// Lists a folder's subfolders, treating one that cannot be listed at all as nothing found
    /// (reported once).
    private IEnumerable<string> Folders(string folder)
    {
        try { return Directory.Exists(folder) ? Directory.EnumerateDirectories(folder, "*", SearchOption.AllDirectories).ToList() : Array.Empty<string>(); }
        catch (Exception error) { ReportOnce("folders/" + folder, "the health check could not list the folders in " + folder + ": " + error.Message); return Array.Empty<string>(); }
    }

    /// <summary>
    /// &lt;bepInEx&gt;\plugins\Foo\Foo.dll becomes plugins/Foo/Foo.dll; a path outside the BepInEx
    /// folder comes out with ../ segments.
    /// </summary>
    private string Relative(string path) => Path.GetRelativePath(_bepInEx, path).Replace('\\', '/');

    private void ReportOnce(string key, string message)
    {
        // HashSet.Add returns false for a key already seen, so later failures under it stay
        // silent.
        if (_reported.Add(key)) _log(message);
    }
}
