/*
 * Gates download addresses. IsAllowed accepts only default-port https without user info, on GitHub
 * hosts or, when enabled, the wiki. Next resolves a redirect's Location against the request and
 * applies the same check again.
 */
namespace ModManager.Core;

/// <summary>Looking at an address before asking a computer to fetch it.</summary>
public static class DownloadAddress
{
    /// <summary>
    /// How many redirects a download may follow before it is given up as a loop.
    /// </summary>
    public const int MaxHops = 5;

    /// <summary>
    /// Whether a download may be fetched from <paramref name="uri"/>: https on the default port,
    /// with no user info, and on GitHub, or on the wiki when <paramref name="wikiDownloads"/> is set.
    /// </summary>
    public static bool IsAllowed(Uri uri, bool wikiDownloads)
    {
        if (!uri.IsAbsoluteUri || uri.Scheme != Uri.UriSchemeHttps || !uri.IsDefaultPort || uri.UserInfo.Length > 0)
        {
            return false;
        }

        // Lowercasing makes host matching case-blind; the leading dot means only subdomains of
        // githubusercontent.com match, and github.com must match exactly.
        var host = uri.Host.ToLowerInvariant();
        return host is "github.com"
            || host.EndsWith(".githubusercontent.com", StringComparison.Ordinal)
            || (wikiDownloads && host == MirrorAddress.Host);
    }

    /// <summary>
    /// Where a request REACHED BY a redirect may go next: nowhere unless the place the
    /// <paramref name="location"/> names is one of <see cref="IsAllowed"/>'s.
    /// </summary>
    public static Uri? Next(Uri request, string? location, bool wikiDownloads)
    {
        if (string.IsNullOrWhiteSpace(location) ||
            !Uri.TryCreate(request, location, out var to) ||
            !IsAllowed(to, wikiDownloads))
        {
            return null;
        }
        return to;
    }
}
