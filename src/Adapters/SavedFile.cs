/*
 * Keeps one text value at a fixed path, telling a missing file apart from a failed read through
 * TryRead. Saving writes a side file and moves it over the target. Failures are logged with the
 * value's label and reported as false.
 */
namespace ModManager.Adapters;

/// <summary>
/// A small text file that keeps one saved value between runs. Failures to read or
/// save it are logged together with their cause.
/// </summary>
internal sealed class SavedFile
{
    private readonly string _path;
    private readonly string _what;
    private readonly Action<string> _log;

    public SavedFile(string path, string what, Action<string> log)
    {
        _path = path;
        _what = what;
        _log = log;
    }

    /// <summary>
    /// The saved text. An unreadable file reads as none at all; a reader that
    /// must tell those apart uses <see cref="TryRead"/>.
    /// </summary>
    public string? Read()
        => TryRead(out var text) ? text : null;

    /// <summary>
    /// Whether this machine's file was readable. A missing file IS readable and
    /// simply holds nothing — only a read that failed makes the result false, and
    /// only then is "no file" wrong to conclude.
    /// </summary>
    public bool TryRead(out string? text)
    {
        try
        {
            text = File.Exists(_path) ? File.ReadAllText(_path) : null;
            return true;
        }
        catch (Exception exception)
        {
            // The label given at construction names the value in the log line.
            _log($"could not read the saved {_what}: {exception.Message}");
            text = null;
            return false;
        }
    }

    /// <summary>Atomic replace: never leave a half-written file behind.</summary>
    public bool Save(string text)
    {
        // The side file has a fixed name, so a leftover from an earlier failed save is simply
        // overwritten by the next one.
        var temporary = _path + ".new";
        try
        {
            Directory.CreateDirectory(Path.GetDirectoryName(_path) ?? ".");
            File.WriteAllText(temporary, text);
            // The overwrite flag lets the move replace an existing file.
            File.Move(temporary, _path, true);
            return true;
        }
        catch (Exception exception)
        {
            _log($"could not save the {_what}: {exception.Message}");
            return false;
        }
    }
}
