// Stand-in for GitHub (github.com, api.github.com, raw.githubusercontent.com), the mods wiki and
// Nexus Mods (its GraphQL API and its file manifests), which can't be reached from this machine.
// A small web server on 127.0.0.1 that answers what the mod manager asks, from a folder of files.
//
//   dotnet WebStandIn.dll <data folder> <port>      (port 0 picks a free one; the address is printed)
// or, inside a test: using var server = new StandInServer(folder, 0); then server.BaseAddress.
//
// A request for https://<host>/<path> comes here as http://127.0.0.1:<port>/<host>/<path>: the
// first path segment names the real host. Answers:
//   GET/HEAD github.com/<o>/<r>/releases/latest   302 to https://github.com/<o>/<r>/releases/tag/<tag>
//                                                 of the first release that is neither draft nor
//                                                 prerelease; to .../releases if none; 404 without
//                                                 releases.json
//   GET api.github.com/repos/<o>/<r>               github.com/<o>/<r>/repo.json (holds "id")
//   GET api.github.com/repos/<o>/<r>/releases      the releases (?per_page=N, 30 by default)
//   GET api.github.com/repositories/<id>/releases/latest      the release above, by repo.json's id
//   GET api.github.com/repositories/<id>/releases/tags/<tag>  the release with that tag_name
//   POST api.nexusmods.com/v2/graphql              mods(offset,count) pages of api.nexusmods.com/
//                                                 mods.json, and the aliased modFiles(modId:N)
//                                                 lists asked for
//   anything else                                  the file <data>/<host>/<path>, or 404
// Data folder:
//   github.com/<o>/<r>/releases.json               releases newest first, as GitHub's API lists them
//                                                 (tag_name, body, draft, prerelease); a release
//                                                 without "assets" gets one per file below
//   github.com/<o>/<r>/repo.json                   {"id": 123, "full_name": "o/r"}
//   github.com/<o>/<r>/releases/download/<tag>/<file>   release assets
//   raw.githubusercontent.com/<o>/<r>/HEAD/game-versions.txt, and other raw files
//   sldb.core-directive.com/downloads/index.json, .../downloads/mods/<file>.zip   the mods wiki
//                                                 (MirrorAddress.Host): its index and its copies
//   api.nexusmods.com/mods.json                    the game's mods: [{modId, name, version, updatedAt,
//                                                 summary, thumbnailUrl, endorsements, downloads,
//                                                 uploader: {name}}]
//   api.nexusmods.com/files/<modId>.json           a mod's files: [{fileId, version, category, uri}]
//   file-metadata.nexusmods.com/file/nexus-files-s3-meta/<file uri>.json   a file's manifest (the
//                                                 file's uri a plain name, without slashes)
// Failing on purpose: beside the path a request names, <data>/<host>/<path>.error holds a status
// code (the rest of the file is the body), "drop" (the connection is closed unanswered) or "hang"
// (no answer until the client gives up).
using System.Text;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace WebStandIn;

public sealed class StandInServer : IDisposable
{
    private readonly string _data;
    private readonly WebApplication _app;
    private readonly CancellationTokenSource _stop = new();

    /// <summary>Where the server answers, ending in a slash: http://127.0.0.1:port/.</summary>
    public Uri BaseAddress { get; }

    public StandInServer(string dataFolder, int port)
    {
        _data = Path.GetFullPath(dataFolder);
        var builder = WebApplication.CreateSlimBuilder();
        builder.Logging.ClearProviders();
        builder.WebHost.UseUrls($"http://127.0.0.1:{port}");
        _app = builder.Build();
        _app.Run(Answer);
        _app.StartAsync().GetAwaiter().GetResult();
        BaseAddress = new Uri(_app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.First() + "/");
    }

    public static void Main(string[] args)
    {
        if (args.Length != 2 || !Directory.Exists(args[0]) || !int.TryParse(args[1], out var port))
        {
            Console.Error.WriteLine("usage: WebStandIn <data folder> <port>");
            Environment.Exit(2);
            return;
        }
        using var server = new StandInServer(args[0], port);
        Console.WriteLine($"serving {Path.GetFullPath(args[0])} at {server.BaseAddress}");
        server._app.WaitForShutdown();
    }

    public void Dispose()
    {
        _stop.Cancel();
        _app.StopAsync().GetAwaiter().GetResult();
    }

    private async Task Answer(HttpContext context)
    {
        var request = context.Request;
        var raw = context.Features.Get<IHttpRequestFeature>()!.RawTarget;
        var isHead = HttpMethods.IsHead(request.Method);
        var path = raw.Split('?')[0].Split('/', StringSplitOptions.RemoveEmptyEntries).Select(Uri.UnescapeDataString).ToArray();
        string? location = null;
        byte[]? content = null;
        var status = 500;
        try
        {
            if (FileOf(path) + ".error" is var error && File.Exists(error))
            {
                var lines = File.ReadAllText(error).Split('\n', 2);
                if (lines[0].Trim() is "drop" or "hang")
                {
                    if (lines[0].Trim() == "hang")
                    {
                        using var either = CancellationTokenSource.CreateLinkedTokenSource(context.RequestAborted, _stop.Token);
                        await Task.Delay(Timeout.Infinite, either.Token).ContinueWith(_ => { });
                    }
                    Console.WriteLine($"{request.Method} {raw} {lines[0].Trim()}");
                    context.Abort();
                    return;
                }
                (status, content) = (int.Parse(lines[0].Trim()), Encoding.UTF8.GetBytes(lines.Length > 1 ? lines[1] : ""));
            }
            else
            {
                var host = path.FirstOrDefault() ?? "";
                switch (host, path.Skip(1).ToArray())
                {
                    case ("github.com", [var o, var r, "releases", "latest"]):
                        if (Releases(o, r) is { } releases)
                        {
                            var latest = Latest(releases);
                            location = $"https://github.com/{o}/{r}/releases"
                                       + (latest is null ? "" : "/tag/" + Uri.EscapeDataString(latest["tag_name"]!.GetValue<string>()));
                        }
                        break;
                    case ("api.github.com", ["repos", var o, var r]):
                        content = IsPlain(o) && IsPlain(r) ? Read(Path.Combine(_data, "github.com", o, r, "repo.json")) : null;
                        break;
                    case ("api.github.com", ["repos", var o, var r, "releases"]):
                        var perPage = int.TryParse(request.Query["per_page"], out var n) ? n : 30;
                        content = Json(Releases(o, r) is { } all ? new JsonArray(all.Take(perPage).Select(x => x!.DeepClone()).ToArray()) : null);
                        break;
                    case ("api.github.com", ["repositories", var id, "releases", "latest"]):
                        content = Json(ReleasesById(id) is { } list ? Latest(list) : null);
                        break;
                    case ("api.github.com", ["repositories", var id, "releases", "tags", var tag]):
                        content = Json(ReleasesById(id)?.FirstOrDefault(x => (string?)x!["tag_name"] == tag));
                        break;
                    case ("api.nexusmods.com", ["v2", "graphql"]) when HttpMethods.IsPost(request.Method):
                        using (var reader = new StreamReader(request.Body, Encoding.UTF8))
                            content = Json(GraphQl(JsonNode.Parse(await reader.ReadToEndAsync())!));
                        break;
                    default:
                        content = Read(FileOf(path));
                        break;
                }
                status = location is not null ? 302 : content is not null ? 200 : 404;
            }
        }
        catch (Exception e)
        {
            (status, location, content) = (500, null, Encoding.UTF8.GetBytes(e.Message));
        }
        Console.WriteLine($"{request.Method} {raw} {status}");
        context.Response.StatusCode = status;
        if (location is not null) context.Response.Headers.Location = location;
        context.Response.ContentType = raw.Split('?')[0].EndsWith(".json") || raw.StartsWith("/api.") ? "application/json" : "application/octet-stream";
        context.Response.ContentLength = content?.Length ?? 0;
        if (!isHead && content is not null) await context.Response.Body.WriteAsync(content);
    }

    /// <summary>The data file a path names, or a name that exists nowhere when a segment would leave the folder.</summary>
    private string FileOf(string[] path) =>
        path.Length == 0 || !path.All(IsPlain) ? Path.Combine(_data, "\0none") : Path.Combine([_data, .. path]);

    private static bool IsPlain(string part) => part is not ("." or "..") && !part.Contains('/') && !part.Contains('\\');

    private static byte[]? Read(string file) => File.Exists(file) ? File.ReadAllBytes(file) : null;

    private static byte[]? Json(JsonNode? node) => node is null ? null : Encoding.UTF8.GetBytes(node.ToJsonString());

    /// <summary>A repository's releases, each with assets from its download folder unless it names its own.</summary>
    private JsonArray? Releases(string owner, string repository)
    {
        var folder = Path.Combine(_data, "github.com", owner, repository);
        if (!IsPlain(owner) || !IsPlain(repository) || Read(Path.Combine(folder, "releases.json")) is not { } text) return null;
        var releases = JsonNode.Parse(text)!.AsArray();
        foreach (var release in releases.OfType<JsonObject>().Where(x => !x.ContainsKey("assets")))
        {
            var tag = release["tag_name"]!.GetValue<string>();
            var assets = Path.Combine(folder, "releases", "download", tag);
            release["assets"] = new JsonArray((Directory.Exists(assets) ? Directory.GetFiles(assets) : []).Order()
                .Select(file => (JsonNode)new JsonObject
                {
                    ["name"] = Path.GetFileName(file),
                    ["size"] = new FileInfo(file).Length,
                    ["browser_download_url"] = $"https://github.com/{owner}/{repository}/releases/download/"
                        + Uri.EscapeDataString(tag) + "/" + Uri.EscapeDataString(Path.GetFileName(file)),
                }).ToArray());
        }
        return releases;
    }

    private static JsonNode? Latest(JsonArray releases) => releases.FirstOrDefault(release =>
        release?["draft"]?.GetValue<bool>() != true && release?["prerelease"]?.GetValue<bool>() != true);

    /// <summary>The releases of the repository whose repo.json holds this id.</summary>
    private JsonArray? ReleasesById(string id)
    {
        var root = Path.Combine(_data, "github.com");
        if (!Directory.Exists(root)) return null;
        foreach (var file in Directory.GetFiles(root, "repo.json", SearchOption.AllDirectories))
        {
            if (JsonNode.Parse(File.ReadAllText(file))?["id"]?.ToString() == id)
            {
                var folder = Path.GetDirectoryName(file)!;
                return Releases(Path.GetFileName(Path.GetDirectoryName(folder)!), Path.GetFileName(folder));
            }
        }
        return null;
    }

    private static readonly Regex FilesAlias = new(@"(\w+)\s*:\s*modFiles\s*\(\s*modId\s*:\s*(\d+)");

    /// <summary>Answers the two queries the mod manager sends, from the data folder, by what they ask.</summary>
    private JsonNode GraphQl(JsonNode ask)
    {
        var query = (string?)ask["query"] ?? "";
        var nexus = Path.Combine(_data, "api.nexusmods.com");
        var data = new JsonObject();
        if (query.Contains("modFiles"))
        {
            foreach (Match alias in FilesAlias.Matches(query))
            {
                var file = Path.Combine(nexus, "files", alias.Groups[2].Value + ".json");
                data[alias.Groups[1].Value] = File.Exists(file) ? JsonNode.Parse(File.ReadAllText(file)) : null;
            }
        }
        else if (query.Contains("mods("))
        {
            var file = Path.Combine(nexus, "mods.json");
            var mods = File.Exists(file) ? JsonNode.Parse(File.ReadAllText(file))!.AsArray() : [];
            var offset = (int?)ask["variables"]?["offset"] ?? 0;
            var count = (int?)ask["variables"]?["count"] ?? 20;
            data["mods"] = new JsonObject
            {
                ["totalCount"] = mods.Count,
                ["nodes"] = new JsonArray(mods.Skip(offset).Take(count).Select(x => x!.DeepClone()).ToArray()),
            };
        }
        else
        {
            return new JsonObject { ["errors"] = new JsonArray(new JsonObject { ["message"] = "the stand-in answers only mods and modFiles" }) };
        }
        return new JsonObject { ["data"] = data };
    }
}
