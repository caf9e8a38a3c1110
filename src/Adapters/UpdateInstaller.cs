/*
 * Downloads a mod's release off the main thread, checks its code and writes its files, both for
 * updates of installed mods and for first installs. Start and StartNew record the mod as
 * installing. A task then fetches a zip: the wiki's copy when the index has one, or else a release
 * of the pinned GitHub repository. It judges the DLLs in the zip and then writes them, refuses
 * them, or keeps the download in a waiting map until Approve or ApproveNew places it. A task's
 * outcome reaches the book only through closures queued for TakeFinished on the main thread, while
 * RollBack and UndoNew run on the caller's thread and do nothing while an install is running.
 */
using System.Collections.Concurrent;
using System.IO.Compression;
using System.Text;
using Mono.Cecil;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// Downloads a mod's release and places its files, which the game
/// uses from the next start. The release is the wiki's copy when its
/// index has one, or else the release on the mod's GitHub repository.
/// Its code is checked before anything is written.
///
/// Nothing blocks: it runs as a task, and reports only through values
/// the main thread reads.
/// </summary>
internal sealed class UpdateInstaller
{
    /// <summary>
    /// A fetched release held in memory: the tag it is installed as, the zip's bytes, and whether
    /// it counts as the wiki's release, a flag the code review receives.
    /// </summary>
    private sealed record Downloaded(string Tag, byte[] Zip, bool IsWikiRelease);

    /// <summary>
    /// A release's DLL is a few megabytes, so this only gives up on a
    /// download that is truly stuck.
    /// </summary>
    private static readonly TimeSpan Timeout = TimeSpan.FromMinutes(2);

    /// <summary>
    /// Used for both GitHub API calls and downloads; it is built in the constructor with redirects
    /// turned off, so Download can check every hop itself.
    /// </summary>
    private readonly HttpClient _client;
    /// <summary>
    /// Holds each mod's install state, its first-install records and the wiki's index; a task's
    /// outcome is written to it only by the closures TakeFinished runs.
    /// </summary>
    private readonly UpdateBook _book;
    /// <summary>
    /// Keeps the files an update replaced, by mod and version, and the list of files each tag
    /// installed; RollBack and Describe take their folders from it.
    /// </summary>
    private readonly BackupShelf _shelf;
    /// <summary>
    /// Remembers a GitHub repository's numeric id after the first lookup, so releases are then
    /// asked for by that id rather than by the repository's name.
    /// </summary>
    private readonly RepositoryPins _pins;
    /// <summary>
    /// Called afresh at each use, so the player's setting at that moment decides whether a wiki
    /// copy is chosen and whether its host may be downloaded from.
    /// </summary>
    private readonly Func<bool> _isUsingWikiCopies;
    private readonly Action<string> _log;
    /// <summary>
    /// Closures left by tasks for the main thread. TakeFinished runs them in the order they were
    /// queued, and the concurrent queue lets tasks add while the main thread drains.
    /// </summary>
    private readonly ConcurrentQueue<Action> _finished = new();

    /// <summary>
    /// Downloads that wait for the player's approval, keyed by the
    /// mod's GUID, so an approved one is placed without downloading
    /// it again.
    /// </summary>
    private readonly ConcurrentDictionary<string, Downloaded> _waiting = new(StringComparer.Ordinal);

    /// <summary>
    /// The same as <see cref="_waiting"/> for a mod's first install,
    /// kept with the target it was downloaded for.
    /// </summary>
    private readonly ConcurrentDictionary<string, (FreshTarget Target, Downloaded Download)> _freshWaiting = new(StringComparer.Ordinal);

    public UpdateInstaller(UpdateBook book, BackupShelf shelf, RepositoryPins pins, string userAgent,
                           Func<bool> isUsingWikiCopies, Uri? webBase, Action<string> log)
    {
        _book = book;
        _isUsingWikiCopies = isUsingWikiCopies;
        _shelf = shelf;
        _pins = pins;
        _log = log;

        // Redirects are followed by hand in Download, so every new address must pass
        // DownloadAddress's rule before it is requested.
        var handler = new WebBase(webBase);
        // A buffered response body over 50 × 1024 × 1024 = 52,428,800 bytes makes the request
        // throw, and the catch in Get or Download turns that into a message.
        _client = new HttpClient(handler)
        {
            Timeout = Timeout,
            MaxResponseContentBufferSize = 50L * 1024 * 1024,
        };
        // Every request from this client carries the given user agent, which GitHub's API expects.
        _client.DefaultRequestHeaders.UserAgent.ParseAdd(userAgent);
    }

    /// <summary>
    /// Fetches the release and places it, on a task.
    ///
    /// Does nothing while the mod is being installed, once it is
    /// installed or refused, or after it was rolled back.
    /// </summary>
    public void Start(ModEntry mod, LatestRelease.Found release, string dllPath, bool isSharedFolder)
    {
        // Installing, Installed and Refused stop any further Start for the mod. Failed,
        // NeedsApproval and None let a new attempt run.
        if (_book.InstallOf(mod.Guid) is InstallState.Installing or InstallState.Installed or InstallState.Refused)
        {
            return;
        }
        // A mod the book reports as rolled back is left at the version the player chose, and no
        // update for it starts.
        if (_book.HasRolledBack(mod.Guid))
        {
            return;
        }
        // The index is read once here, on the caller's thread, and this same snapshot goes to
        // Fetch and FromGitHub on the task.
        var index = _book.Index;
        // MirrorFor gives the wiki's copy of this exact tag, or null; when it is null, the task
        // goes straight to GitHub.
        var mirrored = index.MirrorFor(mod.Guid, mod.Info.UpdateRepository, release.Tag, _isUsingWikiCopies());
        // A download kept from an earlier run that waited for approval is dropped, so Approve
        // cannot place an older release after this one starts.
        _waiting.TryRemove(mod.Guid, out var _);

        _log($"installing {mod.Guid} {release.Tag} over {mod.Version}"
             + (mirrored is null ? "" : $", from the wiki's copy {mirrored.File}"));

        // Run records Installing before the task starts, so a second Start that arrives before
        // this one finishes returns at the check above.
        Run(mod, release.Tag, async () =>
        {
            Downloaded? download;
            InstallState? failure;
            // A wiki copy that fails to download or has the wrong hash does not fail the install:
            // FromMirror returns null and queues the reason, and GitHub is asked instead.
            if (mirrored is not null && await FromMirror(mirrored).ConfigureAwait(false) is { } fromTheWiki)
            {
                download = new Downloaded(release.Tag, fromTheWiki, IsWikiRelease: true);
                failure = null;
            }
            else
            {
                (download, failure) = await Fetch(mod, release, Path.GetFileName(dllPath), index)
                                          .ConfigureAwait(false);
            }
            // A null download that comes with no failure still becomes Failed, so the task always
            // ends with a state to record.
            return download is null
                ? failure ?? new InstallState.Failed("nothing to install")
                : Place(mod, download, dllPath, isSharedFolder, isApproved: false);
        });
    }

    /// <summary>
    /// Places a release that waited for the player's approval, from
    /// the download kept for it; nothing is downloaded again. Does
    /// nothing when no such download is waiting.
    /// </summary>
    public void Approve(ModEntry mod, string dllPath, bool isSharedFolder)
    {
        // Both conditions are needed. The state shows the book still expects approval, and
        // TryRemove takes the download, so a second Approve finds nothing and returns.
        if (_book.InstallOf(mod.Guid) is not InstallState.NeedsApproval
            || !_waiting.TryRemove(mod.Guid, out var download))
        {
            return;
        }
        _log($"installing {mod.Guid} {download.Tag} as the player approved it");
        // isApproved skips the code review, because the player has seen the new powers; Place
        // still refuses a zip that ZipPlan cannot lay out.
        Run(mod, download.Tag, () =>
            Task.FromResult(Place(mod, download, dllPath, isSharedFolder, isApproved: true)));
    }

    /// <summary>
    /// Downloads and places a mod that is not installed yet, on a
    /// task: the wiki's copy when the index has one, or else the
    /// newest release of the mod's GitHub repository. Its files go
    /// into the mods folder; a download whose code needs the player's
    /// approval waits for it.
    /// </summary>
    public void StartNew(FreshTarget target, string pluginsFolder)
    {
        // The same guard as in Start, without the rollback check.
        if (_book.InstallOf(target.Guid) is InstallState.Installing or InstallState.Installed or InstallState.Refused)
        {
            return;
        }
        var index = _book.Index;
        // Any first-install download left waiting from an earlier run is dropped, as Start does
        // for updates.
        _freshWaiting.TryRemove(target.Guid, out var _);

        _log($"installing {target.Guid}{(target.WikiCopy is null
            ? $" from its GitHub releases, {target.GitHub}"
            : $" from the wiki's copy {target.WikiCopy.File}")}");

        RunNew(target, async () =>
        {
            Downloaded? download;
            InstallState? failure;
            // Unlike Start, a wiki copy that cannot be used fails the install instead of falling
            // back to GitHub.
            if (target.WikiCopy is { } wikiCopy)
            {
                (download, failure) = await FromWiki(wikiCopy).ConfigureAwait(false);
            }
            else
            {
                (download, failure) = await FetchNewest(target, index).ConfigureAwait(false);
            }
            return download is null
                ? (failure ?? new InstallState.Failed("nothing to install"), null)
                : PlaceNew(target, download, pluginsFolder, isApproved: false);
        });
    }

    /// <summary>
    /// Places a first install that waited for the player's approval,
    /// from the download kept for it.
    /// </summary>
    public void ApproveNew(string guid, string pluginsFolder)
    {
        // The kept target is placed, not a new one, so the download is written for the DLL name
        // and wiki hash it was judged against.
        if (_book.InstallOf(guid) is not InstallState.NeedsApproval
            || !_freshWaiting.TryRemove(guid, out var waiting))
        {
            return;
        }
        _log($"installing {guid} {waiting.Download.Tag} as the player approved it");
        RunNew(waiting.Target, () =>
            Task.FromResult(PlaceNew(waiting.Target, waiting.Download, pluginsFolder, isApproved: true)));
    }

    /// <summary>
    /// Takes out a mod's first install: the files it wrote are
    /// deleted again and the record of them is dropped. Returns a
    /// message naming the files that could not be deleted, or null.
    /// </summary>
    public string? UndoNew(string guid)
    {
        // Nothing is done while a task may still be writing the files, or when no first install is
        // recorded for this GUID.
        if (_book.InstallOf(guid) is InstallState.Installing
            || _book.FreshOf(guid) is not { } fresh)
        {
            return null;
        }
        var kept = new List<string>();
        var notDeleted = new List<string>();
        // Each file is tried on its own, so one locked file does not stop the rest from being
        // deleted; a file that is already gone counts as deleted.
        foreach (var file in fresh.Files)
        {
            try
            {
                if (File.Exists(file))
                {
                    File.Delete(file);
                }
            }
            catch (Exception ex)
            {
                kept.Add(file);
                notDeleted.Add($"{Path.GetFileName(file)} ({ex.Message})");
            }
        }
        // The record shrinks to the files still on disk, so a later UndoNew tries only those, and
        // the install state stays as it was until every file is gone.
        if (kept.Count > 0)
        {
            _book.RecordFresh(guid, fresh with { Files = kept });
            _log($"could not take out {guid}: could not delete "
                      + string.Join(", ", notDeleted));
            return $"could not delete {string.Join(", ", notDeleted)}";
        }
        // With every file gone, both the record and the state are cleared, so the guard in
        // StartNew lets the mod be installed again.
        _book.RecordFresh(guid, null);
        _book.Record(guid, new InstallState.None());
        _log($"took out {guid}, installed this session, as the player asked");
        return null;
    }

    /// <summary>
    /// The counterpart of Run for first installs. The task's result also carries a FreshInstall
    /// record, which is stored only when PlaceNew wrote files.
    /// </summary>
    private void RunNew(FreshTarget target, Func<Task<(InstallState State, FreshInstall? Fresh)>> install)
    {
        // Installing is recorded before the task exists, so the guards in StartNew, ApproveNew and
        // UndoNew see it at once.
        _book.Record(target.Guid, new InstallState.Installing());
        _ = Task.Run(async () =>
        {
            (InstallState State, FreshInstall? Fresh) result;
            try
            {
                // An exception anywhere in downloading or placing becomes Failed with its message,
                // so the mod leaves Installing once TakeFinished runs the queued closure.
                result = await install().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                result = (new InstallState.Failed(ex.Message), null);
            }
            // The book and the log are updated inside this closure on the main thread, never
            // directly on the task's thread.
            _finished.Enqueue(() =>
            {
                _book.Record(target.Guid, result.State);
                if (result.Fresh is not null)
                {
                    _book.RecordFresh(target.Guid, result.Fresh);
                }
                // The Installed line lists the GUIDs that NeedsOf found, so the player sees which
                // other mods the new one depends on.
                _log(result.State switch
                {
                    InstallState.Failed failure => $"could not install {target.Guid}: {failure.Reason}",
                    InstallState.Refused refusal => $"refused to install {target.Guid}: {refusal.Reason}",
                    InstallState.NeedsApproval waiting =>
                        $"{target.Guid} waits for the player, as its code can: {string.Join(", ", waiting.NewPowers)}",
                    InstallState.Installed done =>
                        $"installed {target.Guid} {done.Tag}; it is used from the next start"
                        + (result.Fresh?.Needs.Count > 0
                            ? $"; it needs {string.Join(", ", result.Fresh.Needs)}"
                            : ""),
                    _ => $"{target.Guid}: {result.State}",
                });
            });
        });
    }

    /// <summary>
    /// Gets a wiki copy's zip, or explains why it cannot be used.
    /// </summary>
    private async Task<(Downloaded? Download, InstallState? Failure)> FromWiki(IndexRelease release)
    {
        // Mismatch runs only when the download reported no problem. The tag is the index's version
        // with a leading v, so version 1.2.0 gives v1.2.0.
        var (zip, problem) = await Download(MirrorAddress.FileUri(release.File)).ConfigureAwait(false);
        problem ??= Sha256Text.Mismatch(zip, release);
        return problem is null
            ? (new Downloaded("v" + release.Version, zip, IsWikiRelease: true), null)
            : (null, new InstallState.Failed($"the wiki's copy {release.File} could not be used: {problem}"));
    }

    /// <summary>
    /// Gets the newest release of the target's GitHub repository,
    /// whose id is pinned the first time it is asked for, or the
    /// reason it cannot be had.
    /// </summary>
    private async Task<(Downloaded? Download, InstallState? Failure)> FetchNewest(FreshTarget target, ModIndex index)
    {
        var repository = target.GitHub ?? "";
        long id;
        // There are three cases. A pin that cannot be read refuses the install, a saved id is used
        // as it is, and with no pin yet GitHub is asked for the id, which is saved before any
        // release is fetched.
        switch (_pins.Read(repository))
        {
            case RepositoryPins.Saved.Unusable unusable:
                return (null, new InstallState.Refused(
                    RepositoryPin.Unusable(unusable.Path, unusable.Problem)));
            case RepositoryPins.Saved.Pinned pinned:
                id = pinned.Id;
                break;
            default:
                var (status, body, error) =
                    await Get(RepositoryPin.RepositoryUri(repository)).ConfigureAwait(false);
                if (error is not null)
                {
                    return (null, new InstallState.Failed(error));
                }
                if (RepositoryPin.IdFrom(Encoding.UTF8.GetString(body)) is not { } found)
                {
                    return (null, new InstallState.Failed(
                        $"GitHub did not say which repository {repository} is"));
                }
                // When the save fails the install stops, so a release is asked for only by an id
                // that has been pinned.
                if (!_pins.Save(repository, found))
                {
                    return (null, new InstallState.Failed($"could not save which GitHub repository {repository} is"));
                }
                id = found;
                break;
        }
        // The newest release is asked for by the repository's id rather than its name.
        var (latestStatus, latestBody, latestError) = await Get(RepositoryPin.LatestUri(id)).ConfigureAwait(false);
        // A 404 here is read as a repository with no published release. It is checked before the
        // error that Get also returns for a 404, so the clearer message wins.
        if (latestStatus == 404)
        {
            return (null, new InstallState.Failed($"{repository} has no release on GitHub yet"));
        }
        if (latestError is not null)
        {
            return (null, new InstallState.Failed(latestError));
        }
        var latest = Encoding.UTF8.GetString(latestBody);
        if (RepositoryPin.TagFrom(latest) is not { } tag)
        {
            return (null, new InstallState.Failed($"GitHub's newest release of {repository} has no tag"));
        }
        // ReleaseAssets.Choose picks the asset for the target's DLL from the release's JSON, or
        // gives the reason none fits.
        var (asset, problem) = ReleaseAssets.Choose(latest, target.Dll);
        if (asset is null)
        {
            return (null, new InstallState.Failed(problem ?? "no file to install"));
        }
        // The asset goes through Download, so its address and every redirect must pass
        // DownloadAddress.
        var (zip, loadProblem) = await Download(asset.Url).ConfigureAwait(false);
        return loadProblem is not null
            ? (null, new InstallState.Failed(loadProblem))
            : (FromGitHub(target.Guid, repository, tag, zip, index), null);
    }

    /// <summary>
    /// Puts a first install's files into the mods folder, or says why
    /// not. Nothing is written when a file is already at one of the
    /// targets, when the DLL is not the one the wiki's index names,
    /// or when its code is refused or needs the player's approval;
    /// one that needs approval is kept so it is not downloaded twice.
    /// </summary>
    private (InstallState State, FreshInstall? Fresh) PlaceNew(FreshTarget target, Downloaded download, string pluginsFolder,
                                                               bool isApproved)
    {
        IReadOnlyList<ModManager.Core.PlacedFile>? files;
        string? refusal;
        // The zip is read again below to write the files, so it has
        // to stay open until they are written; the verdict is worked
        // out first, so a refused zip is never written.
        using (var zip = new ZipArchive(new MemoryStream(download.Zip), ZipArchiveMode.Read))
        {
            (files, refusal) = ZipPlan.Place(
                zip.Entries.Select(entry => new ZipItem(entry.FullName, entry.Length)).ToList(),
                target.Dll, pluginsFolder, isSharedFolder: true);
            // ZipPlan lays out the entries with isSharedFolder set to true, because a new mod goes
            // into the plugins folder itself; a null list means the zip cannot be placed.
            if (files is null)
            {
                return (new InstallState.Refused(refusal ?? "nothing to install"), null);
            }
            // The mod's DLL path is made full and compared without regard to case against each
            // planned target, to find the file that holds the mod's code.
            var modDll = Path.GetFullPath(Path.Combine(pluginsFolder, target.Dll));
            var modFile = files.FirstOrDefault(file =>
                string.Equals(file.Target, modDll, StringComparison.OrdinalIgnoreCase));
            if (modFile is null)
            {
                return (new InstallState.Refused($"the zip does not hold {target.Dll}"), null);
            }
            // A first install never writes over a file that is
            // already there.
            var occupied = files.FirstOrDefault(file => File.Exists(file.Target));
            if (occupied is not null)
            {
                return (new InstallState.Failed($"a file is already at {occupied.Target}"), null);
            }
            // Each planned target is mapped to its zip entry by exact name. A duplicate target
            // makes ToDictionary throw, and RunNew records that as Failed.
            var entryOf = files.ToDictionary(file => file.Target,
                file => zip.Entries.First(entry => entry.FullName == file.EntryName));
            // Only the mod's own DLL is unpacked into memory here, where it is hashed, judged and
            // read for its needs; the other files are extracted straight to disk below.
            var modDllBytes = Unpack(entryOf[modFile.Target]);
            // A wiki copy names its DLL's hash, and a DLL that differs
            // from it is refused.
            var wikiDllSha256 = target.WikiCopy?.DllSha256;
            // Without a wiki copy there is no hash to check, and a GitHub download goes straight
            // on to the code review.
            if (wikiDllSha256 is not null
                && !string.Equals(Sha256Text.Of(modDllBytes),
                    wikiDllSha256, StringComparison.OrdinalIgnoreCase))
            {
                return (new InstallState.Refused(
                    "its DLL is not the one the wiki's index names"), null);
            }
            // An approved download skips Browse.Judge. Otherwise only the mod's DLL is judged
            // here, whereas Review in Place scans every DLL in the zip.
            var verdict = isApproved
                ? new UpdateVerdict.Clear()
                : Browse.Judge(target.Guid, DllScanner.Bytes(modDllBytes), download.IsWikiRelease);
            switch (verdict)
            {
                case UpdateVerdict.Rejected rejection:
                    return (new InstallState.Refused(rejection.Reason), null);
                case UpdateVerdict.NeedsApproval waiting:
                    // The download and its target are kept together, so ApproveNew places exactly
                    // what was judged.
                    _freshWaiting[target.Guid] = (target, download);
                    return (new InstallState.NeedsApproval(download.Tag, waiting.NewPowers), null);
            }
            // The files written so far are tracked, so a failure partway deletes them again and no
            // half-installed mod is left behind.
            var placed = new List<string>();
            try
            {
                foreach (var file in files)
                {
                    // Each file is unpacked beside its target under a .mmnew name and then moved
                    // in, so the target appears only when complete. File.Move without overwrite
                    // throws if something has reached the target since the check above.
                    var temporary = file.Target + ".mmnew";
                    entryOf[file.Target].ExtractToFile(temporary, overwrite: true);
                    try
                    {
                        File.Move(temporary, file.Target);
                    }
                    finally
                    {
                        // The temporary file is removed whether or not the move worked; after a
                        // successful move it no longer exists.
                        if (File.Exists(temporary))
                        {
                            File.Delete(temporary);
                        }
                    }
                    placed.Add(file.Target);
                }
            }
            catch (Exception ex)
            {
                // Deleting the files already placed is best effort. A file that cannot be deleted
                // stays, and the reported reason is the error that stopped the writing.
                foreach (var done in placed)
                {
                    TryRun(() => File.Delete(done));
                }
                return (new InstallState.Failed($"could not write its files: {ex.Message}"), null);
            }
            // The record lists exactly the files written, and UndoNew later deletes these.
            return (new InstallState.Installed(download.Tag),
                    new FreshInstall(placed, NeedsOf(modDllBytes)));
        }
    }

    /// <summary>
    /// The GUIDs a DLL's plugins declare they need. Unreadable bytes
    /// need nothing.
    /// </summary>
    private static IReadOnlyList<string> NeedsOf(byte[] dll)
    {
        // Only relations of kind Needs count, and each GUID once; two plugins that both need the
        // same GUID give one entry.
        try
        {
            using var assembly = AssemblyDefinition.ReadAssembly(new MemoryStream(dll));
            return PluginFileReader.Read(assembly)
                .SelectMany(plugin => plugin.Relations)
                .Where(relation => relation.Kind == RelationKind.Needs)
                .Select(relation => relation.Guid)
                .Distinct(StringComparer.Ordinal)
                .ToList();
        }
        catch
        {
            // Any read failure gives an empty list, so a DLL that Cecil cannot read still
            // installs, with no needs reported.
            return [];
        }
    }

    /// <summary>
    /// Runs on the main thread each tick what the tasks left for it;
    /// true when anything ran.
    /// </summary>
    public bool TakeFinished()
    {
        // The loop drains until the queue is empty, so closures queued while it runs also run in
        // this call.
        var any = false;
        while (_finished.TryDequeue(out var action))
        {
            action();
            any = true;
        }
        return any;
    }

    /// <summary>
    /// Puts a mod's files of an earlier version back from the backup
    /// shelf; they are used from the next start, and the files they
    /// replace are kept on the shelf. Returns null while an install
    /// of the mod is running.
    /// </summary>
    public RollbackState? RollBack(ModEntry mod, string version, string dllPath)
    {
        // A running task may be writing the mod's files, so a rollback is not started until that
        // task has ended.
        if (_book.InstallOf(mod.Guid) is InstallState.Installing)
        {
            return null;
        }
        // Rollback.OnDisk works out which version's files are on disk now from the install state,
        // any earlier rollback and the loaded version. The shelf folders for that version and for
        // the chosen one are the two sides of the swap.
        var onDisk = Rollback.OnDisk(_book.InstallOf(mod.Guid), mod.Rollback, mod.Version);
        var backup = _shelf.FolderOf(mod.Guid, version);
        var installed = _shelf.FolderOf(mod.Guid, onDisk);
        // RollbackPlan pairs the backup's files with those installed for the version on disk, or
        // gives the reason it cannot.
        var (planned, reason) = RollbackPlan.For(
            Path.GetDirectoryName(dllPath) ?? ".", Path.GetFileName(dllPath),
            backup, _shelf.FilesIn(backup),
            _shelf.InstalledFiles(mod.Guid, onDisk), installed);
        var outcome = planned is null
            ? new RollbackState.Failed(version, reason ?? "there is nothing to roll back")
            : ModManager.Core.FileSwap.Restore(
                DiskFiles.Instance, planned,
                version);
        // A failed rollback does not undo one that was already done.
        _book.Record(mod.Guid, outcome is RollbackState.Failed && mod.Rollback is RollbackState.Done
            ? mod.Rollback
            : outcome);
        // A successful rollback also resets the install state to None, as the files on disk are no
        // longer those of the update.
        if (outcome is RollbackState.Done)
        {
            _book.Record(mod.Guid, new InstallState.None());
        }
        _log(outcome is RollbackState.Failed failure
            ? $"could not roll {mod.Guid} back to {version}: {failure.Reason}"
            : $"rolled {mod.Guid} back to {version}; it is used from the next start, the files it replaced are in {installed}");
        return outcome;
    }

    /// <summary>
    /// The counterpart of RunNew for updates. It records Installing at once, runs the install on
    /// the thread pool, and queues the recording of the outcome for TakeFinished; any exception
    /// becomes Failed.
    /// </summary>
    private void Run(ModEntry mod, string tag, Func<Task<InstallState>> install)
    {
        _book.Record(mod.Guid, new InstallState.Installing());
        _ = Task.Run(async () =>
        {
            InstallState result;
            try
            {
                result = await install().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                result = new InstallState.Failed(ex.Message);
            }
            _finished.Enqueue(() =>
            {
                _book.Record(mod.Guid, result);
                _log(Describe(mod, tag, result));
            });
        });
    }

    /// <summary>
    /// Every state not named in an arm above falls to the last one, which names the shelf folder
    /// that Place used for the replaced files, keyed by the loaded version.
    /// </summary>
    private string Describe(ModEntry mod, string tag, InstallState result) => result switch
    {
        InstallState.Failed failure => $"could not install {mod.Guid} {tag}: {failure.Reason}",
        InstallState.Refused refusal => $"refused to install {mod.Guid} {tag}: {refusal.Reason}",
        InstallState.NeedsApproval waiting => $"{mod.Guid} {tag} waits for the player, as it gains: "
                                              + string.Join(", ", waiting.NewPowers),
        _ => $"installed {mod.Guid} {tag}; it is used from the next start, "
             + $"the old files are in {_shelf.FolderOf(mod.Guid, mod.Version)}",
    };

    /// <summary>
    /// Gets the wiki's copy of a release, or null when it cannot be
    /// used, so the release is taken from GitHub instead; the reason
    /// is logged on the main thread's next tick.
    /// </summary>
    private async Task<byte[]?> FromMirror(IndexRelease release)
    {
        // The same checks as FromWiki, but a failure only queues a log line and returns null, and
        // Start then asks GitHub.
        var (zip, problem) = await Download(MirrorAddress.FileUri(release.File)).ConfigureAwait(false);
        problem ??= Sha256Text.Mismatch(zip, release);
        if (problem is null)
        {
            return zip;
        }
        // The log call goes through _finished because this runs on the task's thread.
        _finished.Enqueue(() =>
            _log($"the wiki's copy {release.File} is not used, so GitHub is asked instead: {problem}"));
        return null;
    }

    private async Task<(Downloaded? Download, InstallState? Failure)> Fetch(ModEntry mod, LatestRelease.Found release,
                                                                             string dllName, ModIndex index)
    {
        // KeyOf gives the name under which the repository's pin is kept, from the mod's update
        // setting and the release found.
        var repository = RepositoryPin.KeyOf(mod.Info.UpdateRepository, release);
        long id;
        switch (_pins.Read(repository))
        {
            case RepositoryPins.Saved.Unusable unusable:
                return (null, new InstallState.Refused(RepositoryPin.Unusable(unusable.Path, unusable.Problem)));
            case RepositoryPins.Saved.Pinned pinned:
                id = pinned.Id;
                break;
            default:
                // The repository's id is pinned the first time, so a
                // renamed or replaced repository is noticed later.
                var (status, body, error) = await Get(RepositoryPin.RepositoryUri(release)).ConfigureAwait(false);
                if (error is not null)
                {
                    return (null, new InstallState.Failed(error));
                }
                if (RepositoryPin.IdFrom(Encoding.UTF8.GetString(body)) is not { } found)
                {
                    return (null, new InstallState.Failed(
                        $"GitHub did not say which repository {repository} is"));
                }
                if (!_pins.Save(repository, found))
                {
                    return (null, new InstallState.Failed($"could not save which GitHub repository {repository} is"));
                }
                id = found;
                break;
        }
        // The release is asked for by the pinned id and the exact tag, so the tag Start was given
        // is the one that gets installed.
        var (releaseStatus, releaseBody, releaseError) =
            await Get(RepositoryPin.ReleaseUri(id, release.Tag)).ConfigureAwait(false);
        // A 404 here means the tag is not in the pinned repository. That is a refusal rather than
        // a failure, so the guard in Start stops any retry.
        if (releaseStatus == 404)
        {
            return (null, new InstallState.Refused(RepositoryPin.NotInPinned(release.Tag)));
        }
        if (releaseError is not null)
        {
            return (null, new InstallState.Failed(releaseError));
        }
        var (asset, problem) = ReleaseAssets.Choose(Encoding.UTF8.GetString(releaseBody), dllName);
        if (asset is null)
        {
            return (null, new InstallState.Failed(problem ?? "no file to install"));
        }
        var (zip, loadProblem) = await Download(asset.Url).ConfigureAwait(false);
        return loadProblem is not null
            ? (null, new InstallState.Failed(loadProblem))
            : (FromGitHub(mod.Guid, repository, release.Tag, zip, index), null);
    }

    /// <summary>
    /// A GitHub download, marked as the wiki's release when the
    /// wiki's index lists it as the mod's.
    /// </summary>
    private Downloaded FromGitHub(string guid, string repository, string tag, byte[] zip, ModIndex index)
    {
        // IsWikiRelease also gets the zip's bytes, so a GitHub download counts as the wiki's
        // release only when the index matches it. The flag is then passed on to the code review.
        var isWikiRelease = index.IsWikiRelease(guid, repository, tag, zip);
        if (isWikiRelease)
        {
            _finished.Enqueue(() =>
                _log($"{guid} {tag} from GitHub matches the wiki's list, so it is not held for the player"));
        }
        return new Downloaded(tag, zip, isWikiRelease);
    }

    private InstallState Place(ModEntry mod, Downloaded download, string dllPath, bool isSharedFolder, bool isApproved)
    {
        // The mod's folder is the DLL's folder, or "." when the path has none.
        var modFolder = Path.GetDirectoryName(dllPath) ?? ".";
        IReadOnlyList<ModManager.Core.PlacedFile>? files;
        string? problem;
        Dictionary<string, ZipArchiveEntry>? entryOf;
        // The zip is read to write its files, so it stays open: the
        // verdict is worked out first and a refused zip never is.
        using (var zip = new ZipArchive(new MemoryStream(download.Zip), ZipArchiveMode.Read))
        {
            (files, problem) = ZipPlan.Place(
                zip.Entries.Select(entry => new ZipItem(entry.FullName, entry.Length)).ToList(),
                Path.GetFileName(dllPath), modFolder, isSharedFolder);
            if (files is null)
            {
                return new InstallState.Refused(problem ?? "nothing to install");
            }
            // Each planned target is mapped to its entry by exact name; the entries are used only
            // while the zip above is open.
            entryOf = files.ToDictionary(file => file.Target,
                file => zip.Entries.First(entry => entry.FullName == file.EntryName));

            // A downloaded file's code is checked, and the one a
            // checker named makes it wait for the player before it
            // is written.
            var verdict = isApproved ? new UpdateVerdict.Clear()
                                     : Review(mod.Guid, files, entryOf, dllPath, download.IsWikiRelease);
            // Clear and any other verdict fall through to writing the files.
            switch (verdict)
            {
                case UpdateVerdict.Rejected rejection:
                    return new InstallState.Refused(rejection.Reason);
                case UpdateVerdict.NeedsApproval waiting:
                    // Only the download is kept, unlike a first install, because Approve is given
                    // the DLL path and the folder flag again.
                    _waiting[mod.Guid] = download;
                    return new InstallState.NeedsApproval(download.Tag, waiting.NewPowers);
                default:
                    break;
            }

            // The files are swapped in, each unpacked from the zip to
            // a temporary file first, and the ones they replace are
            // kept on the shelf under the mod's current version.
            ModManager.Core.FileSwap.Replace(DiskFiles.Instance,
                files.Select(file => file.Target).ToList(),
                (target, temporary) =>
                    entryOf[target].ExtractToFile(temporary, overwrite: true),
                modFolder,
                _shelf.FolderOf(mod.Guid, mod.Version));
            // The list of files this tag installed, relative to the mod folder, is kept on the
            // shelf. A failure to record it is ignored, so the install still counts as done.
            TryRun(() => _shelf.RecordInstalled(mod.Guid, download.Tag,
                files.Select(file => Path.GetRelativePath(modFolder, file.Target))));
            return new InstallState.Installed(download.Tag);
        }
    }

    /// <summary>
    /// Judges the DLLs a zip holds against the mod's current ones
    /// before anything is written; a zip without the mod's DLL is
    /// refused.
    /// </summary>
    private static UpdateVerdict Review(string guid, IReadOnlyList<ModManager.Core.PlacedFile> files,
                                         IReadOnlyDictionary<string, ZipArchiveEntry> entryOf,
                                         string dllPath, bool isWikiRelease)
    {
        // The DLL path is made full so it can be compared without regard to case against the
        // planned targets.
        var modDll = Path.GetFullPath(dllPath);
        // Only targets ending in .dll are scanned, so other files in the zip are not judged. Each
        // incoming DLL is marked as new when nothing is yet on disk at its target.
        var dlls = files.Where(file => file.Target.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)).ToList();
        // Every DLL the zip holds, with its members: the one named
        // after the mod and the ones that will sit beside it.
        var incoming = dlls
            .Select(file => (file.Target, dll: new IncomingDll(
                DllScanner.Bytes(Unpack(entryOf[file.Target])), !File.Exists(file.Target))))
            .ToList();
        // The DLLs the update would replace are scanned from disk, so the judge can compare the
        // new code with what is installed.
        var scanned = dlls.Where(file => File.Exists(file.Target)).Select(file => DllScanner.File(file.Target)).ToList();
        var current = incoming.Where(dll => string.Equals(dll.Target, modDll, StringComparison.OrdinalIgnoreCase))
                              .Select(dll => dll.dll.Scan).FirstOrDefault();
        // A zip without the mod's own DLL is rejected before any judging takes place.
        return current is null
            ? new UpdateVerdict.Rejected($"the zip does not hold {Path.GetFileName(dllPath)}")
            : UpdateReview.Judge(guid, current, scanned, incoming.Select(dll => dll.dll), isWikiRelease);
    }

    /// <summary>
    /// The bytes a zip entry unpacks to.
    /// </summary>
    private static byte[] Unpack(ZipArchiveEntry entry)
    {
        // The entry is copied into memory so its bytes can be hashed or scanned after the stream
        // closes.
        using var stream = entry.Open();
        using var copy = new MemoryStream();
        stream.CopyTo(copy);
        return copy.ToArray();
    }

    /// <summary>
    /// Asks GitHub's API; a failure comes back as its message, with
    /// the status it answered.
    /// </summary>
    private async Task<(int Status, byte[] Body, string? Error)> Get(Uri uri)
    {
        // No exception leaves this method: a request that throws becomes status 0 with a message.
        try
        {
            using var request = new HttpRequestMessage(HttpMethod.Get, uri);
            request.Headers.Accept.ParseAdd("application/vnd.github+json");
            using var response = await _client.SendAsync(request).ConfigureAwait(false);
            var status = (int)response.StatusCode;
            // 403 and 429 are both read as GitHub's rate limit for requests made without an
            // account.
            if (status is 403 or 429)
            {
                return (status, [], "GitHub's hourly limit for requests without an account was reached; try again within the hour");
            }
            // Any other status that is not 200, a 404 included, comes back with an empty body and
            // a message; callers that treat 404 differently check the status first.
            if (status != 200)
            {
                return (status, [], $"GitHub answered {status}");
            }
            return (status, await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false), null);
        }
        catch (Exception ex)
        {
            return (0, [], $"could not reach GitHub: {ex.Message}");
        }
    }

    /// <summary>
    /// Downloads from an address DownloadAddress allows. The client
    /// does not follow redirects itself, so each one is followed by
    /// hand and checked against the same rule.
    /// </summary>
    private async Task<(byte[] Value, string? Problem)> Download(Uri uri)
    {
        // The setting is read once, so the first address and every redirect are judged against the
        // same value.
        var wikiDownloads = _isUsingWikiCopies();
        if (!DownloadAddress.IsAllowed(uri, wikiDownloads))
        {
            return ([], $"downloads from {uri.Host} are turned off");
        }
        try
        {
            // hop runs from 0 to 5, so at most six requests are made: the first one and up to five
            // redirects. After that the loop gives up.
            for (var hop = 0; hop <= DownloadAddress.MaxHops; hop++)
            {
                using var response = await _client.GetAsync(uri).ConfigureAwait(false);
                var status = (int)response.StatusCode;
                // Only these five redirect codes are followed; any other status that is not 200 is
                // returned as a problem.
                if (status is 301 or 302 or 303 or 307 or 308)
                {
                    // Next takes the current address and the Location header and gives the next
                    // address, or null when it is not allowed. A null throws here, and the catch
                    // below turns that into the problem.
                    uri = DownloadAddress.Next(uri, response.Headers.Location?.OriginalString, wikiDownloads)
                        ?? throw new InvalidOperationException(
                            $"the download was sent away from GitHub{(wikiDownloads ? " and the wiki" : "")}: {response.Headers.Location}");
                    continue;
                }
                if (status != 200)
                {
                    return ([], $"the download answered {status}");
                }
                return (await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false), null);
            }
            return ([], "the download redirected too many times");
        }
        catch (Exception ex)
        {
            return ([], $"could not download the update: {ex.Message}");
        }
    }

    /// <summary>
    /// Runs an action and ignores any exception, where a failure must not change the outcome:
    /// deleting files after a failed write, or recording the installed list.
    /// </summary>
    private static void TryRun(Action action)
    {
        try
        {
            action();
        }
        catch
        {
        }
    }
}
