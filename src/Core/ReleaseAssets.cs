/*
 * Picks the one mod archive from a GitHub release's JSON. ZipsIn reduces the assets array to named
 * .zip entries with absolute addresses, and Choose narrows them to a single file. It then refuses
 * that file if it is too large or is not hosted where DownloadAddress allows. Every outcome is
 * either an asset or a readable refusal, never both.
 */
using System.Text.Json;

namespace ModManager.Core;

/// <summary>One file a release attached: its name, and where it lives.</summary>
public sealed record ReleaseAsset(string Name, Uri Url, long Size);

/// <summary>Reading a release for the one file that is the mod.</summary>
public static class ReleaseAssets
{
    /// <summary>The largest download that will be taken off GitHub, in bytes.</summary>
    public const long MaxDownloadBytes = 50L * 1024 * 1024;

    /// <summary>
    /// The file to take off a release's <c>assets</c> (its <paramref name="json"/>), and if there is not
    /// exactly one to take, why, in a sentence that can be read out: a lone <c>.zip</c> is taken, and
    /// among several the only one whose name holds the name of the dll.
    /// </summary>
    public static (ReleaseAsset? Asset, string? Refusal) Choose(string json, string dllFileName)
    {
        List<ReleaseAsset> zips;
        // Only malformed JSON throws here; a well-formed document without usable assets gives an
        // empty list instead.
        try { zips = ZipsIn(json); }
        catch (JsonException e) { return (null, "GitHub sent a release that could not be read: " + e.Message); }

        var baseName = Path.GetFileNameWithoutExtension(dllFileName);
        // A lone zip is taken whatever its name; with several, exactly one must contain the dll's
        // base name, ignoring case, so "MyMod.dll" picks "MyMod-1.2.zip" over "Docs.zip", while
        // two matches give null.
        var zip = zips.Count == 1 ? zips[0]
                : zips.Where(z => z.Name.Contains(baseName, StringComparison.OrdinalIgnoreCase)).ToList() is [var one]
                    ? one : null;

        if (zip == null)
        {
            return (null, zips.Count == 0
                ? "the release has no .zip file to install"
                : "the release has several .zip files and none is named after " + baseName);
        }
        if (zip.Size > MaxDownloadBytes)
        {
            return (null, $"{zip.Name} is larger than {MaxDownloadBytes / 1024 / 1024} MB");
        }
        // Passing false keeps the wiki host out, so release files must be on GitHub.
        if (!DownloadAddress.IsAllowed(zip.Url, false))
        {
            return (null, "the release's file is not on GitHub: " + zip.Url);
        }

        return (zip, null);
    }

    private static List<ReleaseAsset> ZipsIn(string json)
    {
        using var doc = JsonDocument.Parse(json);
        var found = new List<ReleaseAsset>();
        if (doc.RootElement.ValueKind != JsonValueKind.Object ||
            !doc.RootElement.TryGetProperty("assets", out var assets) ||
            assets.ValueKind != JsonValueKind.Array)
        {
            return found;
        }

        foreach (var a in assets.EnumerateArray())
        {
            if (a.ValueKind != JsonValueKind.Object)
            {
                continue;
            }
            string? name = a.TryGetProperty("name", out var n) && n.ValueKind == JsonValueKind.String
                ? n.GetString() : null;
            string? url = a.TryGetProperty("browser_download_url", out var u) && u.ValueKind == JsonValueKind.String
                ? u.GetString() : null;
            // A missing or non-integer size becomes 0, which passes the size check in Choose.
            long size = a.TryGetProperty("size", out var s) && s.ValueKind == JsonValueKind.Number && s.TryGetInt64(out var l)
                ? l : 0;

            // A null or relative url fails TryCreate, so such assets are dropped silently rather
            // than causing a refusal.
            if (name != null &&
                name.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) &&
                Uri.TryCreate(url, UriKind.Absolute, out var address))
            {
                found.Add(new ReleaseAsset(name, address, size));
            }
        }
        return found;
    }
}
