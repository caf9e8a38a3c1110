/*
 * Finds which installed mod DLLs reference game types or members that the current interop
 * assemblies lack. Start runs once: it stamps the interop folder, reuses the last session's
 * results for DLLs under a matching stamp, and hands the rest, one path per distinct hash, to a
 * background thread. That thread queues a closure, and the game's thread must call TakeFinished to
 * run it. The closure merges the results into the table FitOf reads, writes the saved file and
 * logs a summary.
 */
using System.Collections.Concurrent;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
///   Which installed mods use things this game's code does not have, found by reading the mods
///   with the game's own code (see <see cref="GameReferences"/>): used at once from the file the
///   last session wrote, and checked in the background when a mod is new or its DLL changed.
/// </summary>
internal sealed class GameFitChecks
{
    private readonly string _interop;
    private readonly string _core;
    private readonly SavedFile _saved;
    private readonly Action<string> _log;

    /// <summary>The mods' results, keyed by the DLL's own hash, so renaming a file costs nothing. Only the game's thread reads and writes it.</summary>
    private readonly Dictionary<string, GameFit> _fits = new(StringComparer.Ordinal);

    /// <summary>Started once.</summary>
    private bool _hasStarted;

    /// <summary>What the check thread is doing to the tables when it finishes. Only the game's thread empties it.</summary>
    private readonly ConcurrentQueue<Action> _finished = new();

    internal GameFitChecks(string interop, string core, SavedFile saved, Action<string> log)
    {
        _interop = interop;
        _core = core;
        _saved = saved;
        _log = log;
    }

    /// <summary>What the check found about this mod, or null before it ran for it.</summary>
    internal GameFit? FitOf(string? dllSha256) =>
        dllSha256 is not null && _fits.TryGetValue(dllSha256, out GameFit? fit) ? fit : null;

    /// <summary>
    ///   Turns in the check's results when its thread has finished, and says whether it turned in
    ///   any. Called from the game's thread.
    /// </summary>
    internal bool TakeFinished()
    {
        // Runs every queued closure in order, so all changes to _fits and the saved file happen on
        // the calling thread; returns true when at least one ran.
        var hasTurnedIn = false;
        while (_finished.TryDequeue(out Action? turnIn))
        {
            turnIn();
            hasTurnedIn = true;
        }

        return hasTurnedIn;
    }

    /// <summary>
    ///   Reads the mods found this session for what the game used to have: from the file the last
    ///   session wrote where it still matches the mods and the game, in the background otherwise.
    ///   Once only.
    /// </summary>
    internal void Start(IReadOnlyList<(string Path, string Sha256)> dlls)
    {
        // A second call returns at once even when the first found no interop folder or could not
        // stamp it, so the check is not retried this session.
        if (_hasStarted) return;
        _hasStarted = true;

        if (!Directory.Exists(_interop))
        {
            /*
              Without the game's files the check has nothing to read the mods against.
            */
            _log($"did not check the mods against the game's code: there is no {_interop} (BepInEx builds it at the first start)");
            return;
        }

        string stamp;
        try
        {
            // The stamp is computed from each interop DLL's name, length and last write ticks;
            // saved results are reused only under an equal stamp.
            stamp = GameFitCache.StampOf(new DirectoryInfo(_interop)
                .EnumerateFiles("*.dll")
                .Select(file => (file.Name, file.Length, file.LastWriteTimeUtc.Ticks)));
        }
        catch (Exception error)
        {
            _log($"did not check the mods against the game's code: could not read {_interop}: {error.Message}");
            return;
        }

        GameFitCache saved = Saved();
        var installed = dlls.Select(dll => dll.Sha256).ToList();
        HashSet<string> toCheck = saved
            .ToCheck(stamp, installed)
            .ToHashSet(StringComparer.Ordinal);

        /*
          The mods whose results the last session wrote belong here as they are; only the new and
          the changed are read again.
        */
        foreach ((string sha256, GameFit fit) in saved.ByDll)
            if (saved.Stamp == stamp && !toCheck.Contains(sha256)) _fits[sha256] = fit;

        if (toCheck.Count == 0) return;

        // Installed copies with the same hash are read once, from the first path listed.
        var paths = dlls
            .Where(dll => toCheck.Contains(dll.Sha256))
            .GroupBy(dll => dll.Sha256)
            .Select(group => group.First())
            .ToList();

        // As a background thread it does not keep the process alive on exit, and its lower
        // priority leaves more time to the game.
        var started = new Thread(() => Run(stamp, saved, paths, installed))
        {
            IsBackground = true,
            Priority = ThreadPriority.BelowNormal,
            Name = "Mod Manager game code check"
        };
        started.Start();
    }

    /// <summary>The table the last session wrote, read once: empty when there is none, and said about when it cannot be read.</summary>
    private GameFitCache Saved()
    {
        string? json = _saved.Read();
        // A missing file starts from an empty table. An unreadable one is logged and also replaced
        // by the empty table, which the next completed check writes over.
        if (json is null) return GameFitCache.Empty;
        GameFitCache? saved = GameFitCache.FromJson(json);
        if (saved is not null) return saved;

        _log("the saved checks of the mods against the game's code are not used: they are of another kind or cannot be read");
        return GameFitCache.Empty;
    }

    private void Run(
        string stamp, GameFitCache saved,
        IReadOnlyList<(string Path, string Sha256)> paths, IReadOnlyList<string> installed)
    {
        var fresh = new Dictionary<string, GameFit>(StringComparer.Ordinal);
        var unreadable = new List<string>();
        try
        {
            using var references = new GameReferences(_interop, _core);
            foreach ((string dllPath, string sha256) in paths)
            {
                // A null result means that DLL could not be read; only its file name is kept, for
                // the summary.
                GameFit? fit = references.Check(dllPath);
                if (fit is not null) fresh[sha256] = fit;
                else unreadable.Add(Path.GetFileName(dllPath));
            }
        }
        catch (Exception error)
        {
            // Any exception drops the whole batch: nothing is stored or saved, and the message
            // reaches the log through the queue, so logging also happens on the game's thread.
            _finished.Enqueue(() => _log($"the check of the mods against the game's code stopped: {error.Message}"));
            return;
        }

        // The JSON is built here, off the game's thread, from the saved table, the new results and
        // the installed hashes; the game's thread only writes it.
        string json = saved.With(stamp, fresh, installed).ToJson();
        // Each outdated DLL is listed with its MissingCount, for example "Foo.dll (3)".
        var outdated = paths
            .Where(dll => fresh.TryGetValue(dll.Sha256, out GameFit? fit) && fit.IsMissingAny)
            .Select(dll => $"{Path.GetFileName(dll.Path)} ({fresh[dll.Sha256].MissingCount})")
            .ToList();
        _finished.Enqueue(() =>
        {
            foreach ((string sha256, GameFit fit) in fresh) _fits[sha256] = fit;
            _saved.Save(json);
            _log($"checked {fresh.Count} mod DLLs against the game's code" +
                 (outdated.Count > 0
                     ? $"; these use things this game version no longer has: {string.Join(", ", outdated)}"
                     : "; none uses anything this game version lacks") +
                 (unreadable.Count > 0
                     ? $"; could not read {string.Join(", ", unreadable)}"
                     : ""));
        });
    }
}
