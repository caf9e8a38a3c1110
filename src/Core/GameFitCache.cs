/*
 * Remembers, per game assembly set, the result of checking each mod DLL, so a launch rereads only
 * what changed. StampOf hashes the sorted file list into a stamp. ToCheck picks the DLLs that have
 * no fit under that stamp. With builds the next cache from fresh fits and the saved fits that are
 * still valid, and ToJson and FromJson carry the cache to disk and back. A new stamp, another
 * schema or unreadable text all mean every DLL is checked again.
 */
using System.Text;
using System.Text.Json;

namespace ModManager.Core;

/// <summary>
/// The launch check's memory: launches remember each DLL's fit while the game's assembly set is unchanged.
/// Another stamp drops the saved fits.
/// </summary>
public sealed record GameFitCache(string Stamp, IReadOnlyDictionary<string, GameFit> ByDll)
{
    /// <summary>Bump on any change to the format or the analysis, so fits written by an older tool get redone.</summary>
    public const int Schema = 3;

    /// <summary>The most DLL fits read per stamp.</summary>
    public const int MaxDlls = 1000;

    /// <summary>
    /// Holds no fits, so ToCheck on it returns every distinct DLL for any stamp.
    /// </summary>
    public static readonly GameFitCache Empty = new("", new Dictionary<string, GameFit>());

    /// <summary>The stamp of this assembly set (name, length, modified): a running game is checked once, not on every refresh.</summary>
    public static string StampOf(IEnumerable<(string Path, long Length, long Modified)> files)
    {
        var builder = new StringBuilder();
        // Sorting without regard to case and lowercasing each path make the stamp ignore both
        // enumeration order and path case, so A.dll and a.dll give the same line.
        foreach (var (path, length, modified) in files.OrderBy(file => file.Path, StringComparer.OrdinalIgnoreCase))
        {
            builder.Append(path.ToLowerInvariant()).Append('|').Append(length).Append('|').Append(modified).Append('\n');
        }
        return Sha256Text.Of(Encoding.UTF8.GetBytes(builder.ToString()));
    }

    /// <summary>The DLLs this stamp has not yet fitted, so only those are read during a launch.</summary>
    public IReadOnlyList<string> ToCheck(string stamp, IEnumerable<string> dlls) => dlls.Distinct(StringComparer.Ordinal)
        .Where(dll => stamp != Stamp || !ByDll.ContainsKey(dll)).ToList();

    /// <summary>This stamp's cache holding only the DLLs still installed: removed mods drop out, fresh fits added.</summary>
    public GameFitCache With(string stamp, IReadOnlyDictionary<string, GameFit> fresh, IEnumerable<string> installed)
    {
        var kept = new Dictionary<string, GameFit>(StringComparer.Ordinal);
        foreach (var dll in installed.Distinct(StringComparer.Ordinal))
        {
            // A fresh fit wins over a saved one. A saved fit is reused only while the stamp is
            // unchanged, and a fit for a DLL missing from installed is never kept.
            if (fresh.TryGetValue(dll, out var value) || (stamp == Stamp && ByDll.TryGetValue(dll, out value)))
            {
                kept[dll] = value;
            }
        }
        return new GameFitCache(stamp, kept);
    }

    public string ToJson()
    {
        using var stream = new MemoryStream();
        using (var writer = new Utf8JsonWriter(stream))
        {
            writer.WriteStartObject();
            writer.WriteNumber("schema", Schema);
            writer.WriteString("interop", Stamp);
            writer.WriteStartObject("dlls");
            foreach (var (name, fit) in ByDll)
            {
                writer.WriteStartObject(name);
                writer.WriteNumber("checked", fit.Checked);
                writer.WriteNumber("missingCount", fit.MissingCount);
                writer.WriteStartArray("missing");
                foreach (var id in fit.Missing) writer.WriteStringValue(id);
                writer.WriteEndArray();
                writer.WriteStartArray("writes");
                foreach (var member in fit.Writes) writer.WriteStringValue(member);
                writer.WriteEndArray();
                writer.WriteBoolean("changesCode", fit.ChangesCode);
                writer.WriteEndObject();
            }
            writer.WriteEndObject();
            writer.WriteEndObject();
        }
        // The writer's using block has ended here, so its output is flushed into the stream before
        // the bytes are read.
        return Encoding.UTF8.GetString(stream.ToArray());
    }

    /// <summary>Null reads as no cache: the game is checked again.</summary>
    public static GameFitCache? FromJson(string text)
    {
        try
        {
            using var document = JsonDocument.Parse(text);
            var root = document.RootElement;
            // Any other schema, or a missing or non-integer one, discards the whole file, so fits
            // written in another format are redone.
            if (root.ValueKind != JsonValueKind.Object || !root.TryGetProperty("schema", out var schema)
                || schema.ValueKind != JsonValueKind.Number || !schema.TryGetInt32(out var version) || version != Schema)
            {
                return null;
            }
            var dlls = new Dictionary<string, GameFit>(StringComparer.Ordinal);
            if (root.TryGetProperty("dlls", out var raw) && raw.ValueKind == JsonValueKind.Object)
            {
                // Only the first MaxDlls entries are read, and ToCheck then reports the rest as
                // unchecked.
                foreach (var item in raw.EnumerateObject().Take(MaxDlls))
                {
                    if (!NexusApi.IsSha256(item.Name)) continue;
                    // An entry that lacks either count is dropped, so that DLL is checked again.
                    if (Json.IntOf(item.Value, "checked") is not { } checkCount || Json.IntOf(item.Value, "missingCount") is not { } missingCount) continue;
                    var missing = Texts(item.Value, "missing").Take(GameFit.MaxNames).ToList();
                    var writes = Texts(item.Value, "writes").Take(GameFit.MaxWrites).ToList();
                    var changesCode = item.Value.TryGetProperty("changesCode", out var raised) && raised.ValueKind == JsonValueKind.True;
                    // Missing keeps at most 50 ids, while MissingCount keeps the larger total.
                    // With missingCount 80 and 50 ids the count stays 80, and with missingCount 2
                    // but 5 ids it rises to 5.
                    dlls[item.Name] = new GameFit(checkCount, Math.Max(missingCount, missing.Count), missing) { Writes = writes, ChangesCode = changesCode };
                }
            }
            return new GameFitCache(Json.StringOf(root, "interop") ?? "", dlls);
        }
        catch (JsonException)
        {
            // Malformed text reads as no cache; only JsonException is caught here.
            return null;
        }
    }

    private static IEnumerable<string> Texts(JsonElement parent, string name) => Json.ArrayOf(parent, name)
        .Where(text => text.ValueKind == JsonValueKind.String).Select(text => text.GetString() ?? "").Where(text => text.Length > 0);
}
