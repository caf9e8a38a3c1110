/*
 * Checks mods for newer releases in the background and hands each result to the game thread. Every
 * request passes through one four-slot gate, and each finished request queues a closure that
 * TakeFinished later runs on the caller's thread. Only those closures and the public methods touch
 * the book, the saved files and the index flags. Results from a Check or Notes request carry a run
 * number and are dropped if Start or Stop has moved the counter on. Index, game-version and
 * changelog results are always recorded.
 */
using System.Collections.Concurrent;
using System.IO;
using System.Net.Http;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// Hält den Nachschlageboard auf dem neusten Stand: fragt je Werk die neueste Ausgabe ab und die
/// Spielversionsliste, höchstens vier Anfragen zur selben Zeit.
/// Die Arbeit läuft außerhalb des Spielkreisels, die Befunde landen in einer Warteschlange,
/// und <c><see cref="TakeFinished"/></c> trägt sie im Spielrahmen ein.
/// Was noch im Flug ist, wenn <c><see cref="Stop"/></c> gerufen wird, erreicht den Stand nicht mehr.
/// </summary>
internal sealed class UpdateChecks
{
    /// <summary>
    /// Wie viele Anfragen höchstens zur selben Zeit laufen.
    /// </summary>
    private const int AtOnce = 4;
    
    /// <summary>
    /// An welcher Textlänge eine Ausgabeseite abgeschnitten wird, damit ein bösartig langer Text
    /// nicht das Spiel aufbläht.
    /// </summary>
    private const int MaxBodyChars = 4 * 1024 * 1024;
    
    /// <summary>
    /// Höchstdauer je Besuch, längere Besuche kommen als Fehler zurück.
    /// </summary>
    private static readonly TimeSpan Timeout = TimeSpan.FromSeconds(10);

    /// <summary>
    /// Redirects are not followed, so a 3xx reply comes back as an Answered value and keeps its
    /// Location header for the caller.
    /// </summary>
    private readonly HttpClient _client;
    private readonly UpdateBook _book;
    private readonly SavedGameVersions _saved;
    private readonly SavedFile _savedIndex;
    private readonly Action<string> _log;
    /// <summary>
    /// Every request passes through Limited, so this is the only cap on concurrency. A waiting
    /// request holds no slot until one is released.
    /// </summary>
    private readonly SemaphoreSlim _slots = new(AtOnce);
    /// <summary>
    /// Closures are added from thread-pool continuations, because every await uses
    /// ConfigureAwait(false). They are taken out only by TakeFinished.
    /// </summary>
    private readonly ConcurrentQueue<Action> _finished = new();
    /// <summary>
    /// Each repository's game-version list is fetched at most once per instance, with names
    /// compared case-insensitively. Stop never clears this set, so a later Start skips repositories
    /// already asked.
    /// </summary>
    private readonly HashSet<string> _askedForGameVersions = new(StringComparer.OrdinalIgnoreCase);

    private bool _hasIndex;
    private bool _isFetchingIndex;
    private bool _hasAskedForIndex;
    /// <summary>
    /// A generation counter: Start and Stop both bump it, and Finish compares a request's captured
    /// value against it.
    /// </summary>
    private int _run;

    public UpdateChecks(UpdateBook book, SavedGameVersions saved, SavedFile savedIndex, string userAgent, Uri? webBase, Action<string> log)
    {
        _book = book;
        _saved = saved;
        _savedIndex = savedIndex;
        _log = log;
        _client = new HttpClient(new WebBase(webBase)) { Timeout = Timeout };
        _client.DefaultRequestHeaders.UserAgent.ParseAdd(userAgent);
    }

    /// <summary>
    /// Ob der Index der Wiki schon einmal angefragt wurde und keine Anfrage mehr läuft.
    /// </summary>
    public bool IsIndexSettled => _hasAskedForIndex && !_isFetchingIndex;

    /// <summary>
    /// Leert den Nachschlageboard, fragt je Werk die jüngste Ausgabe ab, die Spielversionen nur bei
    /// Werken, nach denen noch nicht gefragt wurde, und den Index der Wiki, solange er weder da ist
    /// noch angefragt wird.
    /// Was noch von einem früheren Aufruf ausstand, läuft bis zu Ende und trägt seine Ausgabe nicht ein.
    /// </summary>
    /// <param name="repositories">Die Werke, nach denen gefragt wird, doppelt genannte genügen einer Anfrage.</param>
    public void Start(IEnumerable<string> repositories)
    {
        // If Start is called twice, the first call's checks carry run 1 and the second call's
        // carry run 2. A run-1 answer that arrives late is then discarded in Finish.
        var run = ++_run;
        var list = repositories.Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        // The book is cleared before the Checking markers are written, so entries from an earlier
        // run do not linger beside the new ones.
        _book.Clear();
        _log($"checking GitHub for updates of {list.Count} " +
             $"{(list.Count == 1 ? "repository" : "repositories")}");
        // The index is requested only while none is held and none is in flight. After a failed
        // fetch both flags are false again, so the next Start retries.
        if (!_hasIndex && !_isFetchingIndex)
        {
            _isFetchingIndex = true;
            _hasAskedForIndex = true;
            _ = Index();
        }
        foreach (var repository in list)
        {
            _book.Record(repository, new LatestRelease.Checking());
            _ = Check(run, repository);
            // Add returns false for a repository already asked, including one asked in an earlier
            // Start.
            if (_askedForGameVersions.Add(repository))
            {
                _ = GameVersions(repository);
            }
        }
    }

    /// <summary>
    /// Trägt die zuletzt gespeicherten Spielversionslisten und den gespeicherten Index der Wiki ein.
    /// </summary>
    public void LoadSaved(IEnumerable<string> repositories)
    {
        // Only the parsed list is recorded. Entries the parser skipped go unlogged here, unlike in
        // RecordGameVersions.
        foreach (var repository in repositories.Distinct(StringComparer.OrdinalIgnoreCase))
        {
            var text = _saved.Read(repository);
            if (text is null)
            {
                continue;
            }
            var parsed = GameVersionLists.Parse(text);
            _book.Record(repository, parsed.List);
        }
        var indexText = _savedIndex.Read();
        if (indexText is null)
        {
            return;
        }
        var (read, problem) = ModIndexReader.Parse(indexText);
        if (read is not null)
        {
            _book.Record(read.Index);
        }
        else
        {
            // A saved index that fails to parse is only logged, and the book keeps whatever index
            // it had.
            _log($"the saved index of the wiki's mods is not used: {problem}");
        }
    }

    /// <summary>
    /// Leert den Nachschlageboard; was die laufenden Anfragen noch bringen, wird nicht mehr eingetragen.
    /// </summary>
    public void Stop()
    {
        // In-flight requests keep running and still use their slots. Only their Finish closures
        // see a stale run and do nothing.
        _run++;
        _book.Clear();
    }

    /// <summary>
    /// Holt die Notizen zur Ausgabe, falls sie noch nicht angefragt wurden.
    /// </summary>
    /// <param name="release">Die gefundene Ausgabe.</param>
    /// <param name="installedVersion">Die eingespielte Version.</param>
    public void FetchNotes(LatestRelease.Found release, string installedVersion)
    {
        // Any state other than NotAsked, including Loading, means a request was already made for
        // this release and installed version. That stops repeated calls from fetching twice.
        if (_book.Notes(release, installedVersion) is not NotesState.NotAsked)
        {
            return;
        }
        // The run is captured now, so notes requested before a Stop or a new Start are not
        // recorded into the cleared book.
        var run = _run;
        _book.Record(release, installedVersion, new NotesState.Loading());
        _ = Notes(run, release, installedVersion);
    }

    /// <summary>
    /// Holt den Änderungstext unter der Verknüpfung, falls er noch nicht angefragt wurde.
    /// </summary>
    /// <param name="changelog">Die Verknüpfung, von der der Änderungstext abzulesen ist.</param>
    public void FetchChangelog(Uri changelog)
    {
        if (_book.ChangelogOf(changelog) is not ChangelogState.NotAsked)
        {
            return;
        }
        // Changelog results are not tied to a run, so they are recorded even after Stop.
        _book.Record(changelog, new ChangelogState.Loading());
        _ = Changelog(changelog);
    }

    /// <summary>
    /// Überträgt die zuletzt eingelaufenen Befunde auf den Nachschlageboard.
    /// </summary>
    /// <returns><see langword="true" />, wenn ein Befund angekommen war.</returns>
    public bool TakeFinished()
    {
        var hasTakenAny = false;
        while (_finished.TryDequeue(out var record))
        {
            // Each closure mutates the book and the flags on this thread. If this method is not
            // called regularly, no result ever appears. If a closure throws, the exception leaves
            // this method and later closures stay queued.
            record();
            hasTakenAny = true;
        }
        return hasTakenAny;
    }

    private async Task Check(int run, string repository)
    {
        // The whole lookup holds one slot, however many HEAD requests Find makes through Head.
        var latest = await Limited(() => LatestReleaseFinder.Find(repository, Head)).ConfigureAwait(false);
        Finish(run, () =>
        {
            _book.Record(repository, latest);
            _log($"latest release of {repository}: {Describe(latest)}");
        });
    }

    private async Task Notes(int run, LatestRelease.Found release, string installedVersion)
    {
        var answer = await Limited(() => Get(ReleaseNotes.ListUri(release))).ConfigureAwait(false);
        // The answer is parsed on the worker thread. Only recording it and logging are deferred to
        // the queue.
        var notes = ReleaseNotes.From(answer, installedVersion, release.Tag);
        Finish(run, () =>
        {
            _book.Record(release, installedVersion, notes);
            var reason = notes switch
            {
                NotesState.Busy => "GitHub's hourly limit for requests without an account was reached",
                NotesState.Failed failed => failed.Reason,
                _ => null,
            };
            if (reason is not null)
            {
                _log($"could not load the notes of {release.Owner}/{release.Repository} {release.Tag}: {reason}");
            }
        });
    }

    private async Task Changelog(Uri changelog)
    {
        var answer = await Limited(() => Send(new HttpRequestMessage(HttpMethod.Get, changelog), wantsBody: true))
            .ConfigureAwait(false);
        var state = Changelogs.From(answer);
        // The closure is enqueued directly rather than through Finish, so no run check applies.
        _finished.Enqueue(() =>
        {
            _book.Record(changelog, state);
            if (state is ChangelogState.Failed failed)
            {
                _log($"could not load the changelog {changelog}: {failed.Reason}");
            }
        });
    }

    private async Task Index()
    {
        var answer = await Limited(() => Send(
            new HttpRequestMessage(HttpMethod.Get, MirrorAddress.Index),
            wantsBody: true)).ConfigureAwait(false);
        ModIndexRead? read;
        string problem;
        // Only a 200 is parsed. Any other status, a redirect included, is reported through
        // Problem.
        if (answer is HttpAnswer.Answered { Status: 200 } ok)
        {
            (read, problem) = ModIndexReader.Parse(ok.Body);
        }
        else
        {
            problem = Problem(answer);
            read = null;
        }
        _finished.Enqueue(() =>
        {
            // The flag is cleared on both paths, so a failure leaves the index open to another
            // request from Start.
            _isFetchingIndex = false;
            if (read is null)
            {
                _log($"could not load the index of the wiki's mods, so " +
                     $"{(_book.Index.Mods.Count > 0 ? "the saved one stays in use" : "updates come from GitHub alone")}: " +
                     $"{problem}");
                return;
            }
            _hasIndex = true;
            _book.Record(read.Index);
            // The cast always holds here, because read is non-null only on the 200 branch. The raw
            // body is saved so that LoadSaved can parse it again later.
            _savedIndex.Save(((HttpAnswer.Answered)answer).Body);
            _log($"the wiki's index lists {read.Index.Mods.Count} mods" +
                 (read.Ignored.Count > 0 ? $"; passed over: {string.Join("; ", read.Ignored.Take(10))}" : ""));
        });
    }

    private static string Problem(HttpAnswer answer) => answer switch
    {
        HttpAnswer.Unreachable unreachable => unreachable.Reason,
        HttpAnswer.Answered ok => $"the wiki answered {ok.Status}",
        _ => "no answer"
    };

    private async Task GameVersions(string repository)
    {
        var answer = await Limited(() => Send(
            new HttpRequestMessage(HttpMethod.Get, GameVersionLists.Address(repository)),
            wantsBody: true)).ConfigureAwait(false);
        var text = GameVersionLists.From(answer);
        // Like the index, a game-version result is recorded regardless of Start or Stop.
        _finished.Enqueue(() => RecordGameVersions(repository, text));
    }

    private void RecordGameVersions(string repository, GameVersionListAnswer answer)
    {
        switch (answer)
        {
            case GameVersionListAnswer.Found found:
                _book.Record(repository, found.Read.List);
                // The raw text is stored rather than the parsed list, so LoadSaved runs the same
                // parser on it.
                _saved.Save(repository, found.Text);
                foreach (var ignored in found.Read.Ignored)
                {
                    _log($"in the game-versions.txt of {repository}, {ignored}");
                }
                break;
            case GameVersionListAnswer.Missing:
                // A list reported as missing replaces any earlier one with an empty list and
                // deletes the saved copy.
                _book.Record(repository, GameVersionList.Empty);
                _saved.Forget(repository);
                break;
            case GameVersionListAnswer.Failed failed:
                // A failure records and deletes nothing, so whatever list the book already holds
                // stays in place.
                _log($"could not load the game versions of {repository}, so the saved ones stay in use: {failed.Reason}");
                break;
            default:
                // This throws on the game thread from inside TakeFinished.
                throw new ArgumentOutOfRangeException(nameof(answer), answer, null);
        }
    }

    private void Finish(int run, Action record)
    {
        _finished.Enqueue(() =>
        {
            // The run is compared when the closure is dequeued, not when the request completes. So
            // a Stop issued between completion and TakeFinished still drops the result.
            if (run != _run)
            {
                return;
            }
            record();
        });
    }

    private async Task<T> Limited<T>(Func<Task<T>> work)
    {
        await _slots.WaitAsync().ConfigureAwait(false);
        try
        {
            return await work().ConfigureAwait(false);
        }
        finally
        {
            // The slot is released in finally, even when the work throws, so a failing lookup
            // cannot permanently lose one of the four slots.
            _slots.Release();
        }
    }

    /// <summary>
    /// A HEAD request reads no body, so the answer carries only the status and Location.
    /// </summary>
    private Task<HttpAnswer> Head(Uri uri) => Send(new HttpRequestMessage(HttpMethod.Head, uri), wantsBody: false);

    private Task<HttpAnswer> Get(Uri uri)
    {
        var request = new HttpRequestMessage(HttpMethod.Get, uri);
        // This asks the GitHub API for its JSON media type.
        request.Headers.Accept.ParseAdd("application/vnd.github+json");
        return Send(request, wantsBody: true);
    }

    /// <summary>
    /// Schickt die Anfrage ab; ein misslungener Besuch wird als <c>HttpAnswer.Unreachable</c>
    /// zurückgegeben, statt geworfen zu werden.
    /// </summary>
    private async Task<HttpAnswer> Send(HttpRequestMessage request, bool wantsBody)
    {
        // The host is read before the using block disposes the request, so the error messages can
        // still name it.
        var host = request.RequestUri?.Host ?? "the server";
        try
        {
            using (request)
            {
                // Reading only the headers lets ReadCapped stream the body and stop at the cap,
                // instead of buffering the whole reply.
                using var response = await _client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                    .ConfigureAwait(false);
                var body = wantsBody ? await ReadCapped(response.Content).ConfigureAwait(false) : "";
                return new HttpAnswer.Answered((int)response.StatusCode, response.Headers.Location?.OriginalString, body);
            }
        }
        catch (TaskCanceledException)
        {
            return new HttpAnswer.Unreachable($"{host} did not answer within {Timeout.TotalSeconds} seconds");
        }
        catch (Exception e)
        {
            return new HttpAnswer.Unreachable($"could not reach {host}: {e.Message}");
        }
    }

    /// <summary>
    /// Liest den Inhalt als Text ein, höchstens <see cref="MaxBodyChars"/> Zeichen.
    /// </summary>
    private static async Task<string> ReadCapped(HttpContent content)
    {
        using var s = await content.ReadAsStreamAsync().ConfigureAwait(false);
        // The body is always decoded as UTF-8, whatever charset the server declares.
        using var reader = new StreamReader(s, System.Text.Encoding.UTF8);
        var body = new System.Text.StringBuilder();
        // Each pass reads at most the room left under the cap. For example, with 4,190,000 chars
        // already read, the next read asks for min(16384, 4304) = 4304. The loop then ends exactly
        // at 4,194,304 chars, and the rest is never read.
        var chunk = new char[16 * 1024];
        while (body.Length < MaxBodyChars)
        {
            var read = await reader.ReadAsync(chunk, 0, Math.Min(chunk.Length, MaxBodyChars - body.Length))
                .ConfigureAwait(false);
            if (read <= 0)
            {
                break;
            }
            body.Append(chunk, 0, read);
        }
        return body.ToString();
    }

    /// <summary>
    /// This turns a lookup result into the short phrase used in the log line of Check.
    /// </summary>
    private static string Describe(LatestRelease latest) => latest switch
    {
        LatestRelease.Found found => found.Tag,
        LatestRelease.NoReleases => "no releases yet",
        LatestRelease.Failed failed => $"not found, {failed.Reason}",
        _ => latest.ToString()
    };
}
