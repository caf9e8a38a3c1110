/*
 * Feeds the ProblemBook from two sources: warnings and errors that BepInEx logs while the manager
 * runs, and those already in the newest log file from before it started. LogEvent filters and
 * queues, bounded at MaxWaiting, and counts the overflow. Collect drains the queue only after the
 * earlier file entries are added or given up on, so they come first in the book.
 */
using BepInEx;
using BepInEx.Logging;
using ModManager.Core;
using System.Collections.Concurrent;

namespace ModManager.Adapters;

/// Turns BepInEx's logged warnings and errors into the ProblemBook, so what a mod reports is
/// shown without anyone reading the log. ILogListener's calls come on whatever thread an event
/// is logged on, so LogEvent does no slow work: it queues the event, and Collect, on the main
/// thread, moves the queue into the book and reads the log file once for the problems logged
/// before the manager started.
internal sealed class LogWatch : ILogListener
{
    /// <summary>
    /// At most this many events wait between Collect calls; any beyond that are only counted.
    /// </summary>
    private const int MaxWaiting = 5000;
    private const int MaxFileTries = 20;
    /// <summary>
    /// 16 MiB.
    /// </summary>
    private const long MaxFileBytes = 16L * 1024 * 1024;

    private readonly string _logFolder;
    private readonly string _startLine;
    private readonly Action<string> _log;
    private readonly ConcurrentQueue<LoggedEvent> _waiting = new();
    private int _waitingCount, _lost, _fileTries;
    private bool _hasReadEarlier;

    public ProblemBook Book { get; } = new();

    public LogWatch(string logFolder, string startLine, Action<string> log)
    {
        _logFolder = logFolder;
        _startLine = startLine;
        _log = log;
    }

    public LogLevel LogLevelFilter => LogLevel.Fatal | LogLevel.Error | LogLevel.Warning;

    public void LogEvent(object sender, LogEventArgs eventArgs)
    {
        try
        {
            if ((eventArgs.Level & LogLevelFilter) == LogLevel.None)
                return;
            // Fatal and Error map to Error, and Warning alone maps to Warning.
            var level = (eventArgs.Level & (LogLevel.Fatal | LogLevel.Error)) != LogLevel.None
                ? ProblemLevel.Error : ProblemLevel.Warning;
            // a count of the events still queued, kept with Interlocked since LogEvent runs on
            // whatever thread logged the line
            if (Interlocked.Increment(ref _waitingCount) > MaxWaiting)
            {
                // The slot is claimed first and handed back on overflow: with 5000 waiting, the
                // next event raises the count to 5001, is refused, and the count drops back to
                // 5000 with one more lost.
                Interlocked.Decrement(ref _waitingCount);
                Interlocked.Increment(ref _lost);
                return;
            }
            _waiting.Enqueue(new LoggedEvent(level, eventArgs.Source?.SourceName ?? "",
                eventArgs.Data?.ToString() ?? ""));
        }
        catch (Exception) { } // a listener must never throw into the logger
    }

    /// Runs on the main thread.
    public void Collect()
    {
        if (!_hasReadEarlier)
            ReadEarlier();
        if (!_hasReadEarlier)
            return; // the queued lines wait until the earlier ones from the file are in
        while (_waiting.TryDequeue(out LoggedEvent logged))
        {
            // Each dequeue frees one slot for LogEvent.
            Interlocked.Decrement(ref _waitingCount);
            Book.Add(logged);
        }
        // Exchange reads and zeroes the lost count in one step, so events refused while this runs
        // are counted in the next Collect instead of vanishing.
        Book.AddLost(Interlocked.Exchange(ref _lost, 0));
    }

    public void Dispose() { } // nothing to release

    /// The problems logged before the manager started, from the newest LogOutput*.log, tried up
    /// to MaxFileTries times until the log shows its start line. The file is read shared, since
    /// BepInEx keeps it open for writing, and one larger than MaxFileBytes is not read.
    private void ReadEarlier()
    {
        // Every call counts as a try, whether the log file is missing or does not yet show the
        // start line.
        _fileTries++;
        try
        {
            // The newest file by last write time is the one read.
            string latest = Directory.EnumerateFiles(_logFolder, "LogOutput*.log")
                .OrderByDescending(File.GetLastWriteTimeUtc).FirstOrDefault();
            // No log file, or a null from LogFile.Before, leaves _hasReadEarlier false, so the
            // next Collect tries again.
            IReadOnlyList<LoggedEvent> earlier = latest == null ? null : LogFile.Before(ReadShared(latest), _startLine);
            if (earlier != null)
            {
                foreach (LoggedEvent logged in earlier)
                    Book.Add(logged);
                _hasReadEarlier = true;
            }
        }
        catch (Exception error)
        {
            _log("errors logged before the Mod Manager started are not listed: could not read the BepInEx log: " + error.Message);
            _hasReadEarlier = true; // one report, and no further tries
            return;
        }
        // After MaxFileTries calls without success, the attempt is given up with one message, and
        // Collect starts draining the queue.
        if (_hasReadEarlier || _fileTries < MaxFileTries)
            return;
        _log("errors logged before the Mod Manager started are not listed: the BepInEx log did not show its start line");
        _hasReadEarlier = true;
    }

    private static string ReadShared(string path)
    {
        using FileStream stream = new(path, FileMode.Open, FileAccess.Read,
            FileShare.Read | FileShare.Write | FileShare.Delete);
        if (stream.Length > MaxFileBytes)
            return ""; // too big to read here
        using StreamReader reader = new(stream, System.Text.Encoding.UTF8, true);
        return reader.ReadToEnd();
    }
}
