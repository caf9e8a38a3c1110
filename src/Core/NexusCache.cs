/*
 * The saved answers from Nexus Mods: the game's mods, the file lists of the mods asked about, keyed
 * by Nexus mod id, and the manifests read so far, keyed by a file's Uri and holding the SHA-256 of
 * every DLL inside that file. ToJson and FromJson carry it to disk and back; another schema or
 * unreadable text reads as nothing saved.
 */
using System.Text;
using System.Text.Json;

namespace ModManager.Core;

/// <summary>What Nexus Mods answered, kept between runs. CheckedAt is null only while nothing was asked.</summary>
public sealed record NexusCache(
    DateTimeOffset? CheckedAt,
    IReadOnlyList<NexusMod> Mods,
    IReadOnlyDictionary<int, NexusFiles> Files,
    IReadOnlyDictionary<string, IReadOnlyList<string>> Manifests)
{
    /// <summary>Bump on any change to the saved format, so an older file is asked again.</summary>
    public const int Schema = 1;

    public static readonly NexusCache Empty = new(null, [], new Dictionary<int, NexusFiles>(),
        new Dictionary<string, IReadOnlyList<string>>(StringComparer.Ordinal));

    /// <summary>The first listed mod with this id, or null.</summary>
    public NexusMod? ModById(int modId) => Mods.FirstOrDefault(mod => mod.ModId == modId);

    /// <summary>Every saved file whose manifest holds a DLL with this SHA-256, with the mod it belongs to.</summary>
    public IReadOnlyList<(int ModId, NexusFile File)> FilesWithDll(string sha256) => Files
        .SelectMany(pair => pair.Value.Files, (pair, file) => (ModId: pair.Key, File: file))
        .Where(hit => Manifests.TryGetValue(hit.File.Uri, out var dlls)
            && dlls.Contains(sha256, StringComparer.OrdinalIgnoreCase))
        .ToList();

    /// <summary>The saved file's text; null while nothing was asked, since there is nothing to keep.</summary>
    public string? ToJson()
    {
        if (CheckedAt is not { } checkedAt) return null;
        using var stream = new MemoryStream();
        using (var writer = new Utf8JsonWriter(stream))
        {
            writer.WriteStartObject();
            writer.WriteNumber("schema", Schema);
            writer.WriteString("checked", checkedAt);
            writer.WriteStartArray("mods");
            foreach (var mod in Mods)
            {
                writer.WriteStartObject();
                writer.WriteNumber("id", mod.ModId);
                writer.WriteString("name", mod.Name);
                writer.WriteString("version", mod.Version);
                writer.WriteString("updated", mod.UpdatedAt);
                writer.WriteString("uploader", mod.Uploader);
                writer.WriteString("summary", mod.Summary);
                writer.WriteString("thumbnail", mod.Thumbnail);
                writer.WriteNumber("endorsements", mod.Endorsements);
                writer.WriteNumber("downloads", mod.Downloads);
                writer.WriteEndObject();
            }
            writer.WriteEndArray();
            writer.WriteStartObject("files");
            foreach (var (modId, held) in Files)
            {
                writer.WriteStartObject(modId.ToString(System.Globalization.CultureInfo.InvariantCulture));
                writer.WriteString("updated", held.UpdatedAt);
                writer.WriteStartArray("files");
                foreach (var file in held.Files)
                {
                    writer.WriteStartObject();
                    writer.WriteNumber("fileId", file.FileId);
                    writer.WriteString("version", file.Version);
                    writer.WriteString("category", file.Category);
                    writer.WriteString("uri", file.Uri);
                    writer.WriteEndObject();
                }
                writer.WriteEndArray();
                writer.WriteEndObject();
            }
            writer.WriteEndObject();
            writer.WriteStartObject("manifests");
            foreach (var (uri, dlls) in Manifests)
            {
                writer.WriteStartArray(uri);
                foreach (var dll in dlls) writer.WriteStringValue(dll);
                writer.WriteEndArray();
            }
            writer.WriteEndObject();
            writer.WriteEndObject();
        }
        return Encoding.UTF8.GetString(stream.ToArray());
    }

    /// <summary>The saved answers, or null for another schema or text that cannot be read.</summary>
    public static NexusCache? FromJson(string text)
    {
        try
        {
            using var document = JsonDocument.Parse(text);
            var root = document.RootElement;
            if (Json.IntOf(root, "schema") != Schema
                || !DateTimeOffset.TryParse(Json.StringOf(root, "checked"), System.Globalization.CultureInfo.InvariantCulture,
                    System.Globalization.DateTimeStyles.None, out var checkedAt))
            {
                return null;
            }

            // Mods without an id or a name, and files without an id or a Uri, are left out.
            var mods = Json.ArrayOf(root, "mods")
                .Where(mod => Json.IntOf(mod, "id") is not null && Json.StringOf(mod, "name") is not null)
                .Select(mod => new NexusMod(Json.IntOf(mod, "id")!.Value, Json.StringOf(mod, "name")!,
                    Json.StringOf(mod, "version") ?? "", Json.StringOf(mod, "updated") ?? "", Json.StringOf(mod, "uploader") ?? "")
                {
                    Summary = Json.StringOf(mod, "summary") ?? "",
                    Thumbnail = Json.StringOf(mod, "thumbnail")!,
                    Endorsements = Json.IntOf(mod, "endorsements") ?? 0,
                    Downloads = Json.IntOf(mod, "downloads") ?? 0,
                })
                .ToList();
            var files = new Dictionary<int, NexusFiles>();
            if (root.TryGetProperty("files", out var saved) && saved.ValueKind == JsonValueKind.Object)
            {
                foreach (var held in saved.EnumerateObject())
                {
                    if (!int.TryParse(held.Name, System.Globalization.NumberStyles.None, System.Globalization.CultureInfo.InvariantCulture, out var modId)) continue;
                    files[modId] = new NexusFiles(Json.StringOf(held.Value, "updated") ?? "",
                        Json.ArrayOf(held.Value, "files").Select(FileOf).OfType<NexusFile>().ToList());
                }
            }
            var manifests = new Dictionary<string, IReadOnlyList<string>>(StringComparer.Ordinal);
            if (root.TryGetProperty("manifests", out var read) && read.ValueKind == JsonValueKind.Object)
            {
                foreach (var manifest in read.EnumerateObject().Where(item => item.Value.ValueKind == JsonValueKind.Array))
                {
                    manifests[manifest.Name] = manifest.Value.EnumerateArray()
                        .Where(dll => dll.ValueKind == JsonValueKind.String).Select(dll => dll.GetString()!).ToList();
                }
            }
            return new NexusCache(checkedAt, mods, files, manifests);
        }
        catch (JsonException)
        {
            return null;
        }
    }

    /// <summary>A file as saved or as Nexus lists it; null without an id or a Uri.</summary>
    internal static NexusFile? FileOf(JsonElement file) =>
        Json.IntOf(file, "fileId") is { } id && Json.StringOf(file, "uri") is { } uri
            ? new NexusFile(id, Json.StringOf(file, "version") ?? "", Json.StringOf(file, "category") ?? "", uri)
            : null;
}
