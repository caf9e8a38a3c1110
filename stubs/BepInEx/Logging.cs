// Stand-in for BepInEx.Logging: log sources, the listeners every event goes to, and the disk log
// (BepInEx/LogOutput.log) written in BepInEx's own line format.
namespace BepInEx.Logging;

[Flags]
public enum LogLevel
{
    None = 0, Fatal = 1, Error = 2, Warning = 4, Message = 8, Info = 16, Debug = 32,
    All = Fatal | Error | Warning | Message | Info | Debug
}

public interface ILogSource : IDisposable
{
    string SourceName { get; }
    event EventHandler<LogEventArgs> LogEvent;
}

public interface ILogListener : IDisposable
{
    LogLevel LogLevelFilter { get; }
    void LogEvent(object sender, LogEventArgs eventArgs);
}

public class LogEventArgs : EventArgs
{
    public LogEventArgs(object data, LogLevel level, ILogSource source) => (Data, Level, Source) = (data, level, source);
    public object Data { get; }
    public LogLevel Level { get; }
    public ILogSource Source { get; }
    public override string ToString() => $"[{Level,-7}:{Source.SourceName,10}] {Data}";
}

public class ManualLogSource : ILogSource
{
    public ManualLogSource(string sourceName) => SourceName = sourceName;
    public string SourceName { get; }
    public event EventHandler<LogEventArgs>? LogEvent;
    public void Log(LogLevel level, object data) => LogEvent?.Invoke(this, new LogEventArgs(data, level, this));
    public void LogFatal(object data) => Log(LogLevel.Fatal, data);
    public void LogError(object data) => Log(LogLevel.Error, data);
    public void LogWarning(object data) => Log(LogLevel.Warning, data);
    public void LogMessage(object data) => Log(LogLevel.Message, data);
    public void LogInfo(object data) => Log(LogLevel.Info, data);
    public void LogDebug(object data) => Log(LogLevel.Debug, data);
    public void Dispose() => Logger.Sources.Remove(this);
}

public static class Logger
{
    private static readonly List<ILogListener> listeners = new();
    public static ICollection<ILogListener> Listeners => listeners;
    public static ICollection<ILogSource> Sources { get; } = new List<ILogSource>();
    private static readonly ManualLogSource Own = CreateLogSource("BepInEx");

    public static ManualLogSource CreateLogSource(string sourceName)
    {
        var source = new ManualLogSource(sourceName);
        source.LogEvent += Dispatch;
        Sources.Add(source);
        return source;
    }

    internal static void Log(LogLevel level, object data) => Own.Log(level, data);

    private static void Dispatch(object? sender, LogEventArgs args)
    {
        ILogListener[] now;
        lock (listeners) now = listeners.ToArray();
        foreach (var listener in now)
            if ((args.Level & listener.LogLevelFilter) != LogLevel.None)
                listener.LogEvent(sender ?? args.Source, args);
    }
}

/// <summary>Writes every event to a file in BepInEx's root folder, one line each, as it comes.</summary>
public class DiskLogListener : ILogListener
{
    private readonly StreamWriter _writer;

    public DiskLogListener(string localPath, LogLevel displayedLogLevel = LogLevel.All)
    {
        LogLevelFilter = displayedLogLevel;
        var stream = new FileStream(Path.Combine(Paths.BepInExRootPath, localPath), FileMode.Create, FileAccess.Write, FileShare.ReadWrite | FileShare.Delete);
        _writer = new StreamWriter(stream, System.Text.Encoding.UTF8) { AutoFlush = true };
    }

    public LogLevel LogLevelFilter { get; }

    public void LogEvent(object sender, LogEventArgs eventArgs)
    {
        lock (_writer) _writer.WriteLine(eventArgs.ToString());
    }

    public void Dispose() => _writer.Dispose();
}
