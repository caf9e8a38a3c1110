/*
 * Builds the asks to Nexus Mods and reads its answers: the game's mods a page at a time and the
 * file lists of up to ten mods as GraphQL queries, and a file's manifest (the content list of an
 * uploaded file) as plain JSON. The readers never throw; an answer they cannot use comes back as
 * null with a one-line problem.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;

namespace ModManager.Core;

/// <summary>The addresses, queries and answer readers of Nexus Mods.</summary>
public static class NexusApi
{
    /// <summary>The game's name in Nexus addresses and queries.</summary>
    public const string GameDomain = "survivallog";

    /// <summary>How many mods one page of the mod list asks for.</summary>
    public const int PageSize = 80;

    /// <summary>Where every GraphQL query is posted.</summary>
    public static Uri GraphQl { get; } = new("https://api.nexusmods.com/v2/graphql");

    /// <summary>Where a file's manifest is found, by the file's Uri.</summary>
    public static Uri ManifestBase { get; } = new("https://file-metadata.nexusmods.com/file/nexus-files-s3-meta/");

    /// <summary>The game's numeric id on Nexus Mods, which file lists are asked by.</summary>
    public static int GameId { get; set; }

    /// <summary>Lowercase hex of 64 digits, the form <see cref="Sha256Text"/> writes.</summary>
    public static bool IsSha256(string text) =>
        text.Length == 64 && text.All(c => c is >= '0' and <= '9' or >= 'a' and <= 'f');

    /// <summary>The mod's page on Nexus Mods.</summary>
    public static string PageUrl(int modId) =>
        "https://www.nexusmods.com/" + GameDomain + "/mods/" + modId.ToString(CultureInfo.InvariantCulture);

    /// <summary>The posts tab of the mod's page, where its author is asked.</summary>
    public static string PostsUrl(int modId) => PageUrl(modId) + "?tab=posts";

    /// <summary>Whether Nexus is to be asked again: never asked, or last asked a day or more ago.</summary>
    public static bool IsDue(DateTimeOffset? checkedAt, DateTimeOffset now) =>
        checkedAt is not { } at || now - at >= TimeSpan.FromDays(1);

    /// <summary>The query for one page of the game's mods, starting at <paramref name="offset"/>.</summary>
    public static string ModsRequest(int offset) => Query(
        "query($offset:Int,$count:Int){mods(filter:{gameDomainName:{value:\"" + GameDomain + "\",op:EQUALS}},"
        + "offset:$offset,count:$count){totalCount nodes{modId name version updatedAt summary thumbnailUrl "
        + "endorsements downloads uploader{name}}}}",
        writer => { writer.WriteNumber("offset", offset); writer.WriteNumber("count", PageSize); });

    /// <summary>One page of mods and the total the list holds, or why the answer is of no use.</summary>
    public static (IReadOnlyList<NexusMod>? Mods, int Count, string? Problem) ReadMods(string body)
    {
        var (data, problem) = DataOf(body);
        if (data is not { } found) return (null, 0, problem);
        if (!found.TryGetProperty("mods", out var page) || page.ValueKind != JsonValueKind.Object)
            return (null, 0, "Nexus Mods sent no mod list");
        var mods = Json.ArrayOf(page, "nodes")
            .Where(mod => Json.IntOf(mod, "modId") is not null && Json.StringOf(mod, "name") is not null)
            .Select(mod => new NexusMod(Json.IntOf(mod, "modId")!.Value, Json.StringOf(mod, "name")!,
                Json.StringOf(mod, "version") ?? "", Json.StringOf(mod, "updatedAt") ?? "",
                mod.TryGetProperty("uploader", out var uploader) ? Json.StringOf(uploader, "name") ?? "" : "")
            {
                Summary = Json.StringOf(mod, "summary") ?? "",
                Thumbnail = Json.StringOf(mod, "thumbnailUrl")!,
                Endorsements = Json.IntOf(mod, "endorsements") ?? 0,
                Downloads = Json.IntOf(mod, "downloads") ?? 0,
            })
            .ToList();
        return (mods, Json.IntOf(page, "totalCount") ?? mods.Count, null);
    }

    /// <summary>The query for the file lists of these mods, each under the alias m&lt;id&gt;.</summary>
    public static string FilesRequest(int[] modIds) => Query(
        "query($game:ID!){" + string.Concat(modIds.Distinct().Select(id => "m" + id.ToString(CultureInfo.InvariantCulture)
            + ":modFiles(modId:" + id.ToString(CultureInfo.InvariantCulture) + ",gameId:$game){fileId version category uri} ")) + "}",
        writer => writer.WriteString("game", GameId.ToString(CultureInfo.InvariantCulture)));

    /// <summary>
    /// The file lists of the asked mods; a mod the answer leaves out is left out here too, so it is
    /// asked again next time.
    /// </summary>
    public static (IReadOnlyDictionary<int, IReadOnlyList<NexusFile>>? Files, string? Problem) ReadFiles(string body, int[] batch)
    {
        var (data, problem) = DataOf(body);
        if (data is not { } found) return (null, problem);
        var files = new Dictionary<int, IReadOnlyList<NexusFile>>();
        foreach (var id in batch.Distinct())
        {
            if (found.TryGetProperty("m" + id.ToString(CultureInfo.InvariantCulture), out var list) && list.ValueKind == JsonValueKind.Array)
                files[id] = list.EnumerateArray().Select(NexusCache.FileOf).OfType<NexusFile>().ToList();
        }
        return (files, null);
    }

    /// <summary>Where the manifest of the file with this Uri is read.</summary>
    public static Uri ManifestUri(string fileUri) => new(ManifestBase, Uri.EscapeDataString(fileUri) + ".json");

    /// <summary>
    /// The SHA-256 of every DLL a manifest lists: its entries nest under "children", and a DLL is an
    /// entry whose "name" ends in .dll and which carries a "sha256".
    /// </summary>
    public static (IReadOnlyList<string>? Names, string? Problem) ReadManifest(string body)
    {
        try
        {
            using var document = JsonDocument.Parse(body);
            var dlls = new List<string>();
            Collect(document.RootElement, dlls);
            return (dlls.Distinct(StringComparer.Ordinal).ToList(), null);
        }
        catch (JsonException)
        {
            return (null, "Nexus Mods sent a manifest that is not JSON");
        }
    }

    private static void Collect(JsonElement entry, List<string> dlls)
    {
        if (Json.StringOf(entry, "name") is { } name && name.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)
            && Json.StringOf(entry, "sha256")?.ToLowerInvariant() is { } sha256 && IsSha256(sha256))
        {
            dlls.Add(sha256);
        }
        foreach (var child in Json.ArrayOf(entry, "children")) Collect(child, dlls);
    }

    /// <summary>A GraphQL request body: the query and its variables.</summary>
    private static string Query(string query, Action<Utf8JsonWriter> variables)
    {
        using var stream = new MemoryStream();
        using (var writer = new Utf8JsonWriter(stream))
        {
            writer.WriteStartObject();
            writer.WriteString("query", query);
            writer.WriteStartObject("variables");
            variables(writer);
            writer.WriteEndObject();
            writer.WriteEndObject();
        }
        return Encoding.UTF8.GetString(stream.ToArray());
    }

    /// <summary>The "data" object of a GraphQL answer, or the first error's message.</summary>
    private static (JsonElement? Data, string? Problem) DataOf(string body)
    {
        try
        {
            using var document = JsonDocument.Parse(body);
            var root = document.RootElement;
            if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("data", out var data) && data.ValueKind == JsonValueKind.Object)
                return (data.Clone(), null);
            var error = Json.ArrayOf(root, "errors").Select(item => Json.StringOf(item, "message")).FirstOrDefault(text => text is not null);
            return (null, "Nexus Mods answered " + (error ?? "without data"));
        }
        catch (JsonException)
        {
            return (null, "Nexus Mods sent an answer that is not JSON");
        }
    }
}
