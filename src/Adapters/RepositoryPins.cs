/*
 * Stores one repository number per repository as a text file at root/owner/name.txt, reporting
 * each read as a closed Saved result instead of throwing. Saves write a uniquely named temporary
 * file and then move it over the target, and every failure is logged through the given callback.
 */
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// Persists the number of each repository as a small plain-text file under the root
/// folder, one file per repository.
///
/// A saved number is what was learned once, not what holds now. An absent file is not
/// an error, because the caller simply does not know yet. An unreadable file is named
/// together with its cause.
/// </summary>
internal sealed class RepositoryPins
{
    private readonly string _root;
    private readonly Action<string> _log;

    public RepositoryPins(string root, Action<string> log)
    {
        _root = root;
        _log = log;
    }

    /// <summary>The saved id for one repository, never a side effect beyond a log line.</summary>
    public Saved Read(string repository)
    {
        // PathOf runs before the try, so a repository name without a slash throws to the caller
        // instead of being logged.
        var path = PathOf(repository);
        try
        {
            if (!File.Exists(path)) return new Saved.None();
            if (RepositoryPin.Parse(File.ReadAllText(path)) is { } id) return new Saved.Pinned(id);

            // The file only ever holds a number: anything it holds now is wrong.
            return new Saved.Unusable(path, "it does not hold a repository number");
        }
        catch (Exception exception)
        {
            _log($"could not read the saved number of {repository}: {exception.Message}");
            return new Saved.Unusable(path, exception.Message);
        }
    }

    /// <summary>Atomic replace through a temporary file.</summary>
    public bool Save(string repository, long repositoryId)
    {
        var path = PathOf(repository);
        // A fresh name per call keeps two concurrent saves from writing the same temporary file.
        var temporary = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path) ?? _root);
            File.WriteAllText(temporary, RepositoryPin.Format(repositoryId));
            File.Move(temporary, path, true);
            return true;
        }
        catch (Exception exception)
        {
            _log($"could not save the number of {repository}: {exception.Message}");
            try { File.Delete(temporary); } catch { /* best effort cleanup */ }
            return false;
        }
    }

    private string PathOf(string repository)
    {
        // One file per repository, grouped by owner.
        var parts = repository.ToLowerInvariant().Split('/');
        return Path.Combine(_root, parts[0], parts[1] + ".txt");
    }

    /// <summary>What one repository's saved id is. Tri-state.</summary>
    public abstract record Saved
    {
        /// <summary>
        /// The private constructor limits Saved to the three nested records, so a switch over them
        /// can cover every case.
        /// </summary>
        private Saved() { }

        public sealed record None : Saved;
        public sealed record Pinned(long Id) : Saved;

        /// <summary>Something is there but it is not a usable id.</summary>
        public sealed record Unusable(string Path, string Problem) : Saved;
    }
}
