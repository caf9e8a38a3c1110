/*
 * Reads, writes and deletes one game-versions text per repository at root/owner/name.txt,
 * lowercased. Every file error is logged and swallowed, so reads yield null and saves and deletes
 * report nothing to the caller beyond the log line.
 */
namespace ModManager.Adapters;

/// <summary>
/// Remembers the game versions saved for each repository, as one text file per
/// repository under the root folder, grouped by owner.
/// </summary>
internal sealed class SavedGameVersions
{
    private readonly string _root;
    private readonly Action<string> _log;

    public SavedGameVersions(string root, Action<string> log)
    {
        _root = root;
        _log = log;
    }

    /// <summary>The saved text for one repository. Missing and unreadable both return null.</summary>
    public string? Read(string repository)
    {
        // The path is built before the try, so a name without a slash throws to the caller.
        var path = PathOf(repository);
        try { return File.Exists(path) ? File.ReadAllText(path) : null; }
        catch (Exception exception)
        {
            _log($"could not read the saved game versions of {repository}: {exception.Message}");
            return null;
        }
    }

    /// <summary>Saves the text in the matching repository folder.</summary>
    public void Save(string repository, string text)
    {
        var path = PathOf(repository);
        try
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path) ?? _root);
            // The text is written in place, with no temporary file in between.
            File.WriteAllText(path, text);
        }
        catch (Exception exception) { _log($"could not save the game versions of {repository}: {exception.Message}"); }
    }

    /// <summary>Deletes the saved text in the matching repository folder.</summary>
    public void Forget(string repository)
    {
        var path = PathOf(repository);
        // A missing file is left alone, so forgetting twice is harmless.
        try { if (File.Exists(path)) File.Delete(path); }
        catch (Exception exception) { _log($"could not delete the saved game versions of {repository}: {exception.Message}"); }
    }

    private string PathOf(string repository)
    {
        // Owner/Mod maps to root/owner/mod.txt, and any segments after the second are ignored.
        var parts = repository.ToLowerInvariant().Split('/');
        return Path.Combine(_root, parts[0], parts[1] + ".txt");
    }
}
