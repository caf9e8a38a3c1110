/*
 * Reads the game's mod list from Nexus Mods page by page, then the file lists of candidate mods in
 * batches of ten, then manifests one at a time, and merges them with the answer kept from a former
 * run. Start launches Check off the game's thread under a fresh cancellation source. Check and its
 * helpers never touch the book or the disk; they only queue one closure through Finish.
 * TakeFinished runs that closure on the game's thread, where it records the cache in the book,
 * saves its JSON and logs. Stop cancels the token, and a closure queued for a cancelled token does
 * nothing.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// The kept answers from Nexus Mods: the mods of this game's page as GraphQL queries, and the files and the
/// manifests of the mods changed here or probably shared. The asks run in the background, and the window must
/// not wait.
/// </summary>
internal sealed class NexusLookups
{
    /// <summary>
    /// Serves as the client's whole-request timeout, and appears in the message Send gives when
    /// that timeout ends a request with a TaskCanceledException.
    /// </summary>
    static readonly TimeSpan Timeout = TimeSpan.FromSeconds(15);
    /// <summary>A manifest is short text, and whatever else a link answers about is something else entirely.</summary>
    const int MaxBodyChars = 2 * 1024 * 1024;

    readonly HttpClient _client;
    readonly UpdateBook _book;
    readonly SavedFile _saved;
    readonly Action<string> _log;
    /// <summary>
    /// Filled from background threads by Finish and emptied on the game's thread by TakeFinished,
    /// so it must be a concurrent queue.
    /// </summary>
    readonly ConcurrentQueue<Action> _finished = new();
    /// <summary>
    /// Not null while a check may still publish; Stop clears it at once, and the closure from
    /// Finish clears it when a check ends without being cancelled.
    /// </summary>
    CancellationTokenSource _stop;
    /// <summary>
    /// Set once a check has published or was not due; together with _stop it decides IsWaiting and
    /// IsAsking.
    /// </summary>
    bool _hasRun;

    public NexusLookups(UpdateBook book, SavedFile saved, string appVersion, Uri? webBase, Action<string> log)
    {
        _book = book;
        _saved = saved;
        _log = log;
        // Redirects are not followed: a redirect comes back as its own status, with its Location
        // kept by Send, and is handled like any other answer that is not 200.
        _client = new HttpClient(new WebBase(webBase)) { Timeout = Timeout };
        _client.DefaultRequestHeaders.UserAgent.ParseAdd("LorriNex-ModManager/" + appVersion);
        // A published key must send its application version (the base rules); a personal one is told apart by the
        // key, never by these headers.
        _client.DefaultRequestHeaders.Add("Application-Name", "LorriNex-ModManager");
        _client.DefaultRequestHeaders.Add("Application-Version", appVersion);
    }

    /// <summary>No ask has run yet and none is due.</summary>
    public bool IsWaiting => !_hasRun && _stop == null;
    /// <summary>An ask is running.</summary>
    public bool IsAsking => _stop != null;

    /// <summary>The kept answer from a former run, which is shown until this run's ask is in.</summary>
    public void LoadSaved()
    {
        var raw = _saved.Read();
        // Nothing saved yet is not a problem and is not logged.
        if (raw == null) return;
        var cache = NexusCache.FromJson(raw);
        if (cache == null)
        {
            _log("the saved answers from Nexus Mods are not used: they are of another kind or cannot be read");
            return;
        }
        // Only a cache that parsed reaches the book; an unreadable file leaves the book as it was.
        _book.Record(cache);
    }

    /// <summary>Asks Nexus Mods when an ask is due, and keeps what was read.</summary>
    public void Start(IReadOnlySet<int> ours, IReadOnlyList<int?> foreign, IReadOnlyList<string> wanted)
    {
        var saved = _book.Nexus;
        // Whether a check is due is judged from the check time of the book's current answer. When
        // it is not due, _hasRun is set without any request, so IsWaiting turns false.
        if (!NexusApi.IsDue(saved.CheckedAt, DateTimeOffset.UtcNow))
        {
            _hasRun = true;
            _log("Nexus Mods was asked less than a day ago, at " + saved.CheckedAt?.ToString("u") + ", so it is not asked again");
            return;
        }
        _stop = new CancellationTokenSource();
        // The task is not awaited; Check catches every exception itself and reports it through
        // Finish.
        _ = Check(_stop.Token, saved, ours, foreign, wanted);
    }

    /// <summary>Turns the database off: no more ask. The kept answers are kept, and nothing already read changes.</summary>
    public void Stop()
    {
        // Cancelling makes pending requests end as unreachable and stops the check's closure from
        // changing anything. Because _hasRun is then left alone, IsWaiting is true again when no
        // check had finished.
        _stop?.Cancel();
        _stop = null;
    }

    /// <summary>Applies what the background asks brought, on the game's thread: the window grows with the answers.</summary>
    public bool TakeFinished()
    {
        var any = false;
        // Returns true when any closure ran, even one that returned early for a cancelled token.
        while (_finished.TryDequeue(out var apply)) { apply(); any = true; }
        return any;
    }

    async Task Check(CancellationToken stop, NexusCache saved, IReadOnlySet<int> ours, IReadOnlyList<int?> foreign, IReadOnlyList<string> wanted)
    {
        try
        {
            var (mods, modsProblem) = await ReadList(stop).ConfigureAwait(false);
            if (mods == null)
            {
                // With no list nothing is merged: Finish gets no cache, so the book and the saved
                // file keep the former answer, while the check still counts as run.
                Finish(stop, null, "could not ask Nexus Mods for the game's mods, so " + (saved.Mods.Count > 0 ? "the saved answers stay in use" : "mods from Nexus show no Nexus version") + ": " + modsProblem);
                return;
            }
            var candidates = NexusPlan.Candidates(mods, ours, foreign);
            var fresh = new Dictionary<int, NexusFiles>();
            // A mod listed more than once keeps the time of its first entry.
            var updated = mods.GroupBy(mod => mod.ModId).ToDictionary(group => group.Key, group => group.First().UpdatedAt);
            string filesProblem = null;
            // Chunk makes batches of at most ten ids, so 23 needed mods are asked as 10, 10 and 3.
            foreach (var batch in NexusPlan.NeedFiles(candidates, mods, saved).Chunk(10))
            {
                var answer = await Post(NexusApi.FilesRequest(batch), stop).ConfigureAwait(false);
                string problem;
                IReadOnlyDictionary<int, IReadOnlyList<NexusFile>> read;
                if (answer is not HttpAnswer.Answered { Status: 200 } answered)
                {
                    problem = Problem(answer);
                    read = null;
                }
                else
                {
                    (read, problem) = NexusApi.ReadFiles(answered.Body, batch);
                }
                if (read == null)
                {
                    // Nothing from this batch is used, and the batches left are not asked.
                    filesProblem = problem;
                    // Batches already read stay in fresh and are merged.
                    break;
                }
                foreach (var (modId, files) in read) fresh[modId] = new NexusFiles(updated[modId], files);
            }
            var merged = NexusPlan.MergeFiles(mods, saved, fresh);
            // A manifest feeds the matching with the mods that can take it but are not asked for yet, so the
            // needs are worked out once the files are kept.
            var manifests = new Dictionary<string, IReadOnlyList<string>>(StringComparer.Ordinal);
            string manifestProblem = null;
            // Manifests are fetched one at a time; the first one that cannot be read stops the
            // rest, and those already read are kept.
            foreach (var uri in NexusPlan.NeedManifests(candidates, merged, saved.Manifests, 60, mods, wanted))
            {
                var (names, problem) = ManifestOf(await Send(new HttpRequestMessage(HttpMethod.Get, NexusApi.ManifestUri(uri)), stop).ConfigureAwait(false));
                if (names == null)
                {
                    manifestProblem = problem;
                    break;
                }
                manifests[uri] = names;
            }
            // The cache is built even when some files or manifests failed; those problems only go
            // into the log line.
            var cache = NexusPlan.Merge(DateTimeOffset.UtcNow, mods, saved, fresh, manifests);
            var problems = new[]
            {
                filesProblem == null ? null : "some files were not read: " + filesProblem,
                manifestProblem == null ? null : "some manifests were not read: " + manifestProblem,
            }.OfType<string>().ToList();
            // A stop during the asks drops the result here; Finish's closure checks again, for a
            // stop that comes after the closure is queued.
            if (stop.IsCancellationRequested) return;
            Finish(stop, cache, "Nexus Mods lists " + mods.Count + " mods for the game; read the files of " + fresh.Count
                + " and " + manifests.Count + " manifests" + (problems.Count > 0 ? "; " + string.Join("; ", problems) : ""));
        }
        catch (Exception exception)
        {
            // Any other failure is logged with its message and, like a failed list, changes no
            // kept answer.
            Finish(stop, null, "the check of Nexus Mods stopped: " + exception.Message);
        }
    }

    async Task<(IReadOnlyList<NexusMod> Mods, string Problem)> ReadList(CancellationToken stop)
    {
        var mods = new List<NexusMod>();
        // Pages of 80 start at offsets 0, 80, 160 and so on, with 25 pages at most. With a
        // reported count of 130, page 0 gives 80, page 1 gives 50, and the loop ends at 130.
        for (var page = 0; page < 25; page++)
        {
            var answer = await Post(NexusApi.ModsRequest(page * NexusApi.PageSize), stop).ConfigureAwait(false);
            IReadOnlyList<NexusMod> read;
            int count;
            string problem;
            if (answer is not HttpAnswer.Answered { Status: 200 } answered)
            {
                (read, count, problem) = (null, 0, Problem(answer));
            }
            else
            {
                (read, count, problem) = NexusApi.ReadMods(answered.Body);
            }
            // One failed page discards the whole list, including the pages already read.
            if (read == null) return (null, problem);
            mods.AddRange(read);
            if (read.Count == 0 || mods.Count >= count) break;
        }
        return (mods, null);
    }

    /// <summary>
    /// Publishes the answer on the game's thread; whether the window is shown then is decided there, so a check
    /// cancelled in the meantime publishes nothing.
    /// </summary>
    void Finish(CancellationToken stop, NexusCache cache, string line)
    {
        // Serialising happens here, off the game's thread; a cache whose JSON comes back null is
        // neither recorded nor saved.
        var json = cache?.ToJson();
        _finished.Enqueue(() =>
        {
            // The token belongs to the check's own source, so a check that was stopped and then
            // followed by a new Start cannot clear the new run's _stop.
            if (stop.IsCancellationRequested) return;
            _stop = null;
            _hasRun = true;
            _log(line);
            if (cache == null || json == null) return;
            _book.Record(cache);
            _saved.Save(json);
        });
    }

    /// <summary>
    /// A manifest ask has an answer that is kept regardless of its kind: a manifest that does not exist
    /// becomes an empty list, so mods without one are not asked for every day. Only an unreachable link stays
    /// to be asked again later.
    /// </summary>
    static (IReadOnlyList<string> Names, string Problem) ManifestOf(HttpAnswer answer) => answer switch
    {
        HttpAnswer.Answered { Status: 200 } answered => NexusApi.ReadManifest(answered.Body),
        HttpAnswer.Answered { Status: 403 or 404 } => (Array.Empty<string>(), null),
        _ => (null, Problem(answer)),
    };

    /// <summary>
    /// Builds the log text for an answer that was not used: the unreachable reason, a special text
    /// for 429, or otherwise the bare status.
    /// </summary>
    static string Problem(HttpAnswer answer) => answer switch
    {
        HttpAnswer.Unreachable unreachable => unreachable.Reason,
        HttpAnswer.Answered { Status: 429 } => "Nexus Mods asked to wait before more requests",
        HttpAnswer.Answered answered => "Nexus Mods answered " + answered.Status,
        _ => "no answer",
    };

    /// <summary>
    /// Every GraphQL query goes as a UTF-8 JSON POST to the same endpoint.
    /// </summary>
    Task<HttpAnswer> Post(string body, CancellationToken stop)
        => Send(new HttpRequestMessage(HttpMethod.Post, NexusApi.GraphQl) { Content = new StringContent(body, Encoding.UTF8, "application/json") }, stop);

    async Task<HttpAnswer> Send(HttpRequestMessage request, CancellationToken stop)
    {
        // The host is read before the request is disposed, for the messages in the catches below.
        var host = request.RequestUri?.Host ?? "the server";
        // The catches run in order: a cancellation from stop means checks were turned off, any
        // other TaskCanceledException is taken as the client's timeout, and every other exception
        // becomes unreachable with its message.
        try
        {
            // Only the headers are awaited here; the body is then streamed through ReadCapped
            // under the same token.
            using (request)
            using (var response = await _client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, stop).ConfigureAwait(false))
            {
                var status = (int)response.StatusCode;
                var location = response.Headers.Location?.OriginalString;
                var body = await ReadCapped(response.Content, stop).ConfigureAwait(false);
                return new HttpAnswer.Answered(status, location, body);
            }
        }
        catch (OperationCanceledException) when (stop.IsCancellationRequested) { return new HttpAnswer.Unreachable("update checks were turned off"); }
        catch (TaskCanceledException) { return new HttpAnswer.Unreachable(host + " did not answer within " + Timeout.TotalSeconds + " seconds"); }
        catch (Exception exception) { return new HttpAnswer.Unreachable("could not reach " + host + ": " + exception.Message); }
    }

    /// <summary>
    /// Reads at most MaxBodyChars, 2,097,152 characters, and drops the rest. Each read asks only
    /// for the room left, so once 2,097,000 characters have been read, the last call reads at most
    /// 152.
    /// </summary>
    static async Task<string> ReadCapped(HttpContent content, CancellationToken stop)
    {
        using var stream = await content.ReadAsStreamAsync(stop).ConfigureAwait(false);
        using var reader = new System.IO.StreamReader(stream, Encoding.UTF8);
        var body = new StringBuilder();
        // Reads go 16,384 characters at a time.
        var chunk = new char[16 * 1024];
        int read;
        while (body.Length < MaxBodyChars
            && (read = await reader.ReadAsync(chunk.AsMemory(0, Math.Min(chunk.Length, MaxBodyChars - body.Length)), stop).ConfigureAwait(false)) > 0)
        {
            body.Append(chunk, 0, read);
        }
        return body.ToString();
    }
}
