/*
 * Turns catalogue text that was already downloaded into a ModIndexRead, or into a one-line reason
 * why it cannot. Parse requires an object root whose schema is exactly 1. It then passes the root
 * to one reader per section (mods, conflicts, broken, nexus_ids, listed), and all of them add to a
 * shared ignored list with a short reason for each entry they drop. Mods must run before Listed,
 * because its GUIDs are the set Listed uses to drop duplicates. Every list and reason is capped,
 * so an oversized catalogue is cut short rather than refused.
 */
using System.Text.Json;
using System.Text.RegularExpressions;

namespace ModManager.Core;

/// <summary>
/// Reads the catalogue of what the wiki has mirrored.
///
/// The Core never downloads this. It is handed text that something else has
/// downloaded, and says what that text is worth: either a catalogue it can
/// show, or why there is not one. A JSON failure is not allowed past it,
/// because its caller is a scan that must still be able to finish.
/// </summary>
public static class ModIndexReader
{
    /// <summary>The only schema this program speaks.</summary>
    public const int Schema = 1;

    // A ceiling, not an expectation. Beyond it only the first entries are kept.
    private const int MaxMods = 2000;

    /// <summary>
    /// Releases past the 200th of a mod, like mods past the 2000th, are skipped without any note in
    /// the ignored list.
    /// </summary>
    private const int MaxReleasesPerMod = 200;

    // The same ceiling for the catalogue's other lists.
    private const int MaxListed = 2000;

    /// <summary>
    /// Cut applies this limit in characters to reasons and to the names of listed mods; names in
    /// the mirrored list are not cut.
    /// </summary>
    private const int MaxText = 2000;

    /// <summary>Reads <paramref name="json"/> as a catalogue, or says why not.</summary>
    public static (ModIndexRead? Index, string? Failure) Parse(string json)
    {
        // Only JsonException becomes a failure here, so the readers below check each element's
        // ValueKind before calling any Get or TryGetProperty that would throw on the wrong kind.
        try
        {
            // The document is disposed when the try ends, so the readers copy everything they keep
            // out as strings and numbers.
            using var document = JsonDocument.Parse(json);
            var root = document.RootElement;
            if (root.ValueKind != JsonValueKind.Object)
            {
                return (null, "the index is not a JSON object");
            }

            // A schema written as a string, as a fraction or beyond Int32 range counts as missing,
            // not as a different schema.
            if (!root.TryGetProperty("schema", out var schemaElement)
                || schemaElement.ValueKind != JsonValueKind.Number
                || !schemaElement.TryGetInt32(out var schema))
            {
                return (null, "the index does not say its schema");
            }

            // Exact match only: schema 2 is refused as "the index is schema 2, and this Mod
            // Manager reads schema 1", and so is schema 0.
            if (schema != Schema)
            {
                return (null, $"the index is schema {schema}, and this Mod Manager reads schema {Schema}");
            }

            var ignored = new List<string>();
            // Read first so that its GUIDs can be handed to Listed in the initializer below.
            var mods = Mods(root, ignored);
            // A missing "generated" string becomes empty rather than failing the read.
            var catalogue = new ModIndex(
                StringOf(root, "generated") ?? "",
                mods,
                Conflicts(root, ignored),
                Broken(root, ignored),
                NexusIds(root, ignored))
            {
                Listed = Listed(root, ignored, mods.Select(mod => mod.Guid).ToHashSet(StringComparer.Ordinal)),
            };
            // A successful read can still carry ignored entries, and the caller receives both.
            return (new ModIndexRead(catalogue, ignored), null);
        }
        catch (JsonException failure)
        {
            return (null, $"the index could not be read: {failure.Message}");
        }
    }

    /// <summary>
    /// One object per build. Ordering is the catalogue's own, and is preserved.
    /// </summary>
    private static List<IndexMod> Mods(JsonElement root, List<string> ignored)
    {
        var mods = new List<IndexMod>();
        // Ordinal, so GUIDs that differ only in case count as two mods; the first entry of a GUID
        // wins and later ones are noted.
        var seen = new HashSet<string>(StringComparer.Ordinal);
        foreach (var item in ArrayOf(root, "mods").Take(MaxMods))
        {
            // TryGetProperty throws on an element that is not an object, hence the kind check
            // before StringOf.
            var guid = item.ValueKind == JsonValueKind.Object ? StringOf(item, "guid") : null;
            // A GUID longer than 200 characters is reported the same way as a missing one.
            if (guid is null || guid.Length > 200)
            {
                ignored.Add("a mod without a GUID");
                continue;
            }

            if (!seen.Add(guid))
            {
                ignored.Add($"a second entry for {guid}");
                continue;
            }

            var slug = StringOf(item, "slug");
            var github = StringOf(item, "github");
            // A bad page name or repository is dropped to null and noted, but the mod itself is
            // kept.
            if (slug != null && !MirrorAddress.IsSlug(slug))
            {
                ignored.Add($"the page name of {guid}: {slug}");
                slug = null;
            }

            if (github != null && !IsRepository(github))
            {
                ignored.Add($"the repository of {guid}: {github}");
                github = null;
            }

            var releases = new List<IndexRelease>();
            // A missing or non-array "releases" gives an empty list, so a mod can be kept with no
            // releases at all.
            foreach (var release in ArrayOf(item, "releases").Take(MaxReleasesPerMod))
            {
                var (parsed, problem) = Release(release);
                if (parsed is not null)
                {
                    releases.Add(parsed);
                }
                else
                {
                    // A reason reads like "a release of X: 1.0 has a size of 0".
                    ignored.Add($"a release of {guid}: {problem}");
                }
            }

            // The name falls back to the GUID, and the Nexus id is null unless it is a positive
            // Int32.
            mods.Add(new IndexMod(
                guid,
                StringOf(item, "name") ?? guid,
                slug,
                PositiveInt(item, "nexus"),
                github,
                releases));
        }

        return mods;
    }

    /// <summary>
    /// Checks run in a fixed order, and only the first failure is reported.
    /// </summary>
    private static (IndexRelease? Release, string? Why) Release(JsonElement item)
    {
        if (item.ValueKind != JsonValueKind.Object)
        {
            return (null, "it is not an object");
        }

        var version = StringOf(item, "version");
        var file = StringOf(item, "file");
        var sha256 = StringOf(item, "sha256");
        var dllSha256 = StringOf(item, "dll_sha256");
        // A size that is missing, not a number or not a whole Int64 becomes 0, which the size
        // check below then refuses.
        var size = item.TryGetProperty("size", out var sizeElement)
                   && sizeElement.ValueKind == JsonValueKind.Number
                   && sizeElement.TryGetInt64(out var sizeValue)
            ? sizeValue
            : 0L;

        // A missing version gives "its version cannot be read: " with nothing after the colon.
        if (version is null || ReleaseVersion.Parse(version) is null)
        {
            return (null, $"its version cannot be read: {version}");
        }

        if (file is null || !MirrorAddress.IsFileName(file))
        {
            return (null, $"{version} names no usable file: {file}");
        }

        // Accepted sizes run from 1 to 52,428,800 bytes (50 × 1024 × 1024).
        if (size <= 0 || size > 50L * 1024 * 1024)
        {
            return (null, $"{version} has a size of {size}");
        }

        // A download is checked against this hash, so a release without a
        // usable one is not kept.
        if (sha256 is null || !Sha256Hex.IsMatch(sha256))
        {
            return (null, $"{version} has no usable SHA-256");
        }

        // The DLL hash is optional: an unreadable one is cleared without refusing the release and
        // without a note.
        if (dllSha256 is not null && !Sha256Hex.IsMatch(dllSha256))
        {
            dllSha256 = null;
        }

        // Non-string, empty and over-40-character game names are dropped silently, and at most 50
        // are kept.
        var games = ArrayOf(item, "games")
            .Where(game => game.ValueKind == JsonValueKind.String)
            .Select(game => game.GetString() ?? "")
            .Where(game => game.Length is > 0 and <= 40)
            .Take(50)
            .ToList();
        return (new IndexRelease(version, games, file, size, sha256, dllSha256), null);
    }

    // The tables. An entry this client cannot read is ignored, with its reason.
    private static List<IndexConflict> Conflicts(JsonElement root, List<string> ignored)
    {
        var result = new List<IndexConflict>();
        foreach (var item in ArrayOf(root, "conflicts").Take(MaxListed))
        {
            var a = item.ValueKind == JsonValueKind.Object ? StringOf(item, "a") : null;
            var b = item.ValueKind == JsonValueKind.Object ? StringOf(item, "b") : null;
            // A conflict of a mod with itself is refused; a and b are not checked against the mods
            // list.
            if (a is null || b is null || a == b || WhyOf(item) is not { } why)
            {
                ignored.Add("a conflict that does not name two mods and why");
                continue;
            }

            result.Add(new IndexConflict(a, b, why));
        }

        return result;
    }

    private static List<IndexBroken> Broken(JsonElement root, List<string> ignored)
    {
        var result = new List<IndexBroken>();
        foreach (var item in ArrayOf(root, "broken").Take(MaxListed))
        {
            var guid = item.ValueKind == JsonValueKind.Object ? StringOf(item, "guid") : null;
            // Versions are read only when a GUID is present, and unreadable ones are dropped
            // silently: ["1.0", "x"] keeps ["1.0"], while ["x"] alone leaves none, so the entry is
            // ignored.
            var versions = guid is null
                ? new List<string>()
                : ArrayOf(item, "versions")
                    .Where(version => version.ValueKind == JsonValueKind.String)
                    .Select(version => version.GetString() ?? "")
                    .Where(version => ReleaseVersion.Parse(version) is not null)
                    .ToList();
            if (guid is null || versions.Count == 0 || WhyOf(item) is not { } why)
            {
                ignored.Add("a broken build that does not name a mod, its versions and why");
                continue;
            }

            result.Add(new IndexBroken(guid, versions, why));
        }

        return result;
    }

    private static Dictionary<string, int> NexusIds(JsonElement root, List<string> ignored)
    {
        var result = new Dictionary<string, int>(StringComparer.Ordinal);
        // A missing or non-object map gives an empty table without any note.
        if (!root.TryGetProperty("nexus_ids", out var map) || map.ValueKind != JsonValueKind.Object)
        {
            return result;
        }

        foreach (var pair in map.EnumerateObject().Take(MaxListed))
        {
            if (pair.Value.ValueKind == JsonValueKind.Number
                && pair.Value.TryGetInt32(out var id)
                && id > 0)
            {
                // Property names are not checked, and if a name appears twice the later id
                // replaces the earlier.
                result[pair.Name] = id;
            }
            else
            {
                // Zero, negative, fractional, out-of-range and non-number ids land here.
                ignored.Add($"the Nexus page of {pair.Name}");
            }
        }

        return result;
    }

    /// <summary>
    /// The mods the wiki lists but does not mirror: each names its GUID, its
    /// GitHub repository and its DLL. A GUID the mirrored list already names,
    /// or one named twice here, is ignored.
    /// </summary>
    private static List<IndexListed> Listed(
        JsonElement root,
        List<string> ignored,
        IReadOnlySet<string> mirrored)
    {
        var result = new List<IndexListed>();
        var seen = new HashSet<string>(StringComparer.Ordinal);
        foreach (var item in ArrayOf(root, "listed").Take(MaxListed))
        {
            var guid = item.ValueKind == JsonValueKind.Object ? StringOf(item, "guid") : null;
            // The repository and DLL are read only when a GUID was found.
            var github = guid is null ? null : StringOf(item, "github");
            var dll = guid is null ? null : StringOf(item, "dll");
            if (guid is null
                || guid.Length > 200
                || github is null
                || !IsRepository(github)
                || dll is null
                || !DllName.IsMatch(dll)
                || dll.Contains(".."))
            {
                ignored.Add("a listed mod that does not name its GUID, its GitHub repository and its DLL");
                continue;
            }

            // Validity is checked first; then a GUID already mirrored is dropped even on its first
            // appearance here, with the same message as a repeat.
            if (mirrored.Contains(guid) || !seen.Add(guid))
            {
                ignored.Add($"a second entry for {guid}");
                continue;
            }

            result.Add(new IndexListed(
                guid,
                Cut(StringOf(item, "name") ?? guid),
                PositiveInt(item, "nexus"),
                github,
                dll));
        }

        return result;
    }

    /// <summary>The reason in English and in Chinese, the Chinese falling back to the English; null without one.</summary>
    private static BilingualText? WhyOf(JsonElement item)
    {
        // StringOf gives null for a missing or empty "why", so such an entry has no reason and is
        // ignored by its caller.
        var english = StringOf(item, "why");
        if (english is null)
        {
            return null;
        }

        // Both languages are cut to 2000 characters after the fallback.
        return new BilingualText(Cut(english), Cut(StringOf(item, "zh") ?? english));
    }

    /// <summary>The ceiling again, for text rather than for a list.</summary>
    private static string Cut(string text) => text.Length <= MaxText ? text : text[..MaxText];

    private static bool IsRepository(string text)
    {
        // Exactly one slash: "a/b/c" and "a" are refused, and each half must pass
        // ModInfoReader.IsGitHubName.
        var parts = text.Split('/');
        return parts.Length == 2 && ModInfoReader.IsGitHubName(parts[0]) && ModInfoReader.IsGitHubName(parts[1]);
    }

    /// <summary>The array under <paramref name="name"/>, empty when it is not an array.</summary>
    private static IEnumerable<JsonElement> ArrayOf(JsonElement item, string name) =>
        item.ValueKind == JsonValueKind.Object
        && item.TryGetProperty(name, out var array)
        && array.ValueKind == JsonValueKind.Array
            ? array.EnumerateArray().ToList()
            : Enumerable.Empty<JsonElement>();

    /// <summary>The string under <paramref name="name"/>, trimmed, or null.</summary>
    private static string? StringOf(JsonElement item, string name)
    {
        // Unlike ArrayOf, this does not check that item is an object, so callers test that first.
        // Emptiness is tested before trimming, so a value of only spaces comes back as an empty
        // string, not null.
        if (!item.TryGetProperty(name, out var element)
            || element.ValueKind != JsonValueKind.String
            || element.GetString() is not { Length: > 0 } text)
        {
            return null;
        }

        return text.Trim();
    }

    /// <summary>The whole number under <paramref name="name"/>, positive, or null.</summary>
    private static int? PositiveInt(JsonElement item, string name)
    {
        // Fractions, values outside Int32 range, zero and negatives all give null.
        return item.TryGetProperty(name, out var element)
               && element.ValueKind == JsonValueKind.Number
               && element.TryGetInt32(out var value)
               && value > 0
            ? value
            : null;
    }

    /// <summary>
    /// Lowercase only, the form Sha256Text produces, so Mismatch can compare with plain equality;
    /// an uppercase hash in the index is refused.
    /// </summary>
    private static readonly Regex Sha256Hex = new("^[0-9a-f]{64}$", RegexOptions.CultureInvariant);

    /// <summary>
    /// The extension is case-sensitive, so "Mod.DLL" is refused, and no slash or backslash can
    /// appear.
    /// </summary>
    private static readonly Regex DllName = new(
        @"^[A-Za-z0-9_][A-Za-z0-9_.-]{0,100}\.dll$",
        RegexOptions.CultureInvariant);
}
