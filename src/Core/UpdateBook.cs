/*
 * Collects every result the update section shows, keyed per repository, mod GUID, changelog
 * address or release-plus-installed-version, and answers queries by combining them. StateOf runs
 * through Latest, which swaps a failed check for the release the index knows, then Judge compares
 * versions and attaches the notes recorded under the same key NotesKey builds. Rollback queries
 * prefer what was recorded this session over the backups on disk. Every Record overwrites, so the
 * last result fed in wins. Clear resets only the latest releases and notes; installs, rollbacks,
 * changelogs, game versions, offered installs, the index and the Nexus cache survive it.
 */
namespace ModManager.Core;

// Everything the update section knows, kept in one place.
//
// Nothing here touches the network; feeding the results in and asking
// what is there keep the ordering rules where a test can reach them.
public sealed class UpdateBook
{
    /// <summary>
    /// Repository keys ignore case here and in _gameVersions, while GUID-keyed maps compare
    /// ordinally, so "MyMod" and "mymod" are two different mods.
    /// </summary>
    private readonly Dictionary<string, LatestRelease> _latest = new(StringComparer.OrdinalIgnoreCase);
    private readonly Dictionary<string, NotesState> _notes = new(StringComparer.Ordinal);
    private readonly Dictionary<string, InstallState> _installs = new(StringComparer.Ordinal);
    private readonly Dictionary<string, RollbackState> _rollbacks = new(StringComparer.Ordinal);
    private readonly Dictionary<Uri, ChangelogState> _changelogs = new();
    private readonly Dictionary<string, GameVersionList> _gameVersions = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// The index is replaced whole by Record(ModIndex); until then it is ModIndex.Empty, so every
    /// index fallback finds nothing.
    /// </summary>
    public ModIndex Index { get; private set; } = ModIndex.Empty;
    public NexusCache Nexus { get; private set; } = NexusCache.Empty;

    // Installs offered this session, by mod GUID.
    private readonly Dictionary<string, FreshInstall> _fresh = new(StringComparer.Ordinal);

    public void Record(string repository, LatestRelease latest)
        => _latest[repository] = latest;

    public void Record(ModIndex index)
        => Index = index;

    public void Record(NexusCache nexus)
        => Nexus = nexus;

    // What one repository's releases say about the game versions played.
    public void Record(string repository, GameVersionList list)
        => _gameVersions[repository] = list;

    // The game versions one listing names. Two sources, tried in order.
    public IReadOnlyList<string> GameVersionsListed(string? repository, string guid,
        string modVersion, string dllSha256)
    {
        // The mod's own releases are the source when they answered.
        if (repository is not null && _gameVersions.TryGetValue(repository, out var list))
            return list.For(modVersion);
        // What the index names is the fallback, found by the mod GUID,
        // its version and the DLL fingerprint.
        return Index.Identify(guid, modVersion, dllSha256)?.Games ?? Array.Empty<string>();
    }

    public void Record(Uri changelog, ChangelogState state)
        => _changelogs[changelog] = state;

    public void Record(LatestRelease.Found release, string installedVersion, NotesState notes)
        => _notes[NotesKey(release, installedVersion)] = notes;

    public void Record(string guid, InstallState install)
        => _installs[guid] = install;

    /// <summary>
    /// Passing null withdraws an offer instead of storing an empty entry, keeping FreshGuids
    /// limited to live offers.
    /// </summary>
    public void RecordFresh(string guid, FreshInstall? fresh)
    {
        if (fresh is null) _fresh.Remove(guid);
        else _fresh[guid] = fresh;
    }

    // The install offered this session for this mod, if there is one.
    public FreshInstall? FreshOf(string guid)
        => _fresh.TryGetValue(guid, out var fresh) ? fresh : null;

    // Every install still offered this session, across the list.
    public IReadOnlyCollection<string> FreshGuids => _fresh.Keys;

    public void Record(string guid, RollbackState rollback)
        => _rollbacks[guid] = rollback;

    /// <summary>
    /// Installs, rollbacks and the other maps stay, so a fresh check does not forget what was
    /// installed or undone this session.
    /// </summary>
    public void Clear()
    {
        _latest.Clear();
        _notes.Clear();
    }

    // Every repository recorded has answered; nothing is waiting on the network.
    public bool IsSettled => _latest.Count > 0 && _latest.Values.All(latest => latest is not LatestRelease.Checking);

    /// <summary>
    /// A null address means the mod names no changelog (None); an address never recorded means it
    /// was not fetched yet (NotAsked).
    /// </summary>
    public ChangelogState ChangelogOf(Uri? changelog)
    {
        if (changelog is null) return new ChangelogState.None();
        return _changelogs.TryGetValue(changelog, out var state) ? state : new ChangelogState.NotAsked();
    }

    public InstallState InstallOf(string guid)
        => _installs.TryGetValue(guid, out var install) ? install : new InstallState.None();

    // What undo offers for this mod. With nothing recorded this session
    // the backups on disk decide.
    public RollbackState RollbackOf(string guid, IReadOnlyList<string> backupVersions, string runningVersion)
    {
        // A state recorded this session always wins, even if the backups on disk would now give
        // another target.
        if (_rollbacks.TryGetValue(guid, out var recorded)) return recorded;
        var version = Rollback.Target(backupVersions, runningVersion, InstallOf(guid));
        return version is null ? new RollbackState.None() : new RollbackState.Available(version);
    }

    public bool HasRolledBack(string guid)
        => _rollbacks.TryGetValue(guid, out var state) && state is RollbackState.Done;

    // The release the card should be built from: what the repository's
    // own releases answered, or, when they could not be read, what the
    // index records for that repository.
    public LatestRelease? Latest(string? repository)
    {
        // An unknown or null repository gives null, which StateOf shows as NotChecked.
        if (repository is null || !_latest.TryGetValue(repository, out var latest)) return null;
        // Only Failed is replaced; Checking and NoReleases pass through even when the index knows
        // a release.
        return latest switch
        {
            LatestRelease.Failed when Index.LatestOf(repository) is { } known => known,
            _ => latest,
        };
    }

    // The notes recorded for a release and the installed version, or
    // NotAsked when none were recorded.
    public NotesState Notes(LatestRelease.Found release, string installedVersion)
        => _notes.TryGetValue(NotesKey(release, installedVersion), out var notes)
            ? notes : new NotesState.NotAsked();

    public UpdateState StateOf(string? repository, string installedVersion)
    {
        return Latest(repository) switch
        {
            null => new UpdateState.NotChecked(),
            LatestRelease.Checking => new UpdateState.Checking(),
            LatestRelease.NoReleases => new UpdateState.NoReleases(),
            LatestRelease.Failed failed => new UpdateState.Failed(failed.Reason),
            LatestRelease.Found latest => Judge(latest, installedVersion),
            _ => throw new InvalidOperationException("unknown latest release"),
        };
    }

    /// <summary>
    /// A tag or installed version that does not parse gives Unreadable; an installed version equal
    /// to or newer than the latest gives UpToDate.
    /// </summary>
    private UpdateState Judge(LatestRelease.Found latest, string installedVersion)
    {
        var newest = ReleaseVersion.Parse(latest.Tag);
        var running = ReleaseVersion.Parse(installedVersion);
        if (newest is null || running is null)
            return new UpdateState.Unreadable(latest.Tag);
        return newest.CompareTo(running) > 0
            ? new UpdateState.Available(latest.Tag, Notes(latest, installedVersion))
            : new UpdateState.UpToDate(latest.Tag);
    }

    // The release to update to, only when it is strictly newer than the
    // installed version.
    public LatestRelease.Found? UpdateFor(string? repository, string installedVersion)
        => StateOf(repository, installedVersion) is UpdateState.Available
           && Latest(repository) is LatestRelease.Found found ? found : null;

    /// <summary>
    /// Owner "Foo", repository "Bar", tag "v1.2", installed "1.0" give "foo/bar|v1.2|1.0"; only
    /// owner and repository are lowercased, so tag and version must match exactly between Record
    /// and Notes.
    /// </summary>
    private static string NotesKey(LatestRelease.Found release, string installedVersion)
        => $"{release.Owner.ToLowerInvariant()}/{release.Repository.ToLowerInvariant()}|{release.Tag}|{installedVersion}";
}
