// Finds the newest release of a GitHub repository without asking
// api.github.com, by following the redirect of the public releases
// address.
namespace ModManager.Core;

public static class LatestReleaseFinder
{
    // A link to the newest release redirects to that release; a
    // repository with no release at all redirects to its releases
    // list. Any other redirect is followed at most this many times.
    private const int MaxHops = 3;

    public static Uri LatestUri(string repository)
        => new($"https://github.com/{repository}/releases/latest");

    // The five ways following one of those addresses can read:
    //   - it leads to a release, a release of another repository, or
    //     to still another address
    //   - the repository has no release at all
    //   - it does not answer (no network, a firewall, GitHub down)
    //   - it answers with something that is not a GitHub page
    //   - it does not exist at all
    public static async Task<LatestRelease> Find(string repository,
        Func<Uri, Task<HttpAnswer>> head)
    {
        var uri = LatestUri(repository);
        // Runs at most MaxHops + 1 = 4 requests; only a Step.Again result goes round again, so a
        // fourth address that still points back to a latest page falls out to the
        // too-many-redirects failure.
        for (var hop = 0; hop <= MaxHops; hop++)
        {
            HttpAnswer answer;
            {
                answer = await head(uri).ConfigureAwait(false);
            }
            HttpAnswer.Answered redirect;
            switch (answer)
            {
                case HttpAnswer.Unreachable unreachable: return new LatestRelease.Failed(unreachable.Reason);
                // Only 301, 302, 303, 307 and 308 count as a redirect; every other status,
                // including 200 and 304, falls to the two cases below, because the latest address
                // is expected to redirect every time.
                case HttpAnswer.Answered { Status: >= 301 and <= 303 or 307 or 308 } moved: redirect = moved; break;
                case HttpAnswer.Answered { Status: 404 }: return new LatestRelease.Failed($"GitHub has no repository {repository}");
                case HttpAnswer.Answered answered: return new LatestRelease.Failed($"GitHub answered {answered.Status}");
                default: throw new InvalidOperationException("unknown HTTP answer");
            }
            // The Location is read against the address just requested, so a relative Location
            // resolves against the current hop.
            switch (Read(uri, redirect.Location))
            {
                case Step.Release release: return release.Latest;
                case Step.NoReleases: return new LatestRelease.NoReleases();
                case Step.Again again: uri = again.Uri; break;
                default: return new LatestRelease.Failed($"GitHub sent an unexpected address: {redirect.Location}");
            }
        }
        return new LatestRelease.Failed("GitHub redirected too many times");
    }

    private static Step Read(Uri request, string location)
    {
        if (string.IsNullOrWhiteSpace(location)
            || !Uri.TryCreate(request, location, out var reached))
            return new Step.Unexpected();
        if (reached.Scheme != Uri.UriSchemeHttps
            || !reached.Host.Equals("github.com", StringComparison.OrdinalIgnoreCase)
            || !reached.IsDefaultPort
            || reached.UserInfo.Length > 0)
            return new Step.Unexpected();

        // "/o/r/releases/tag/v1.2" splits into o, r, releases, tag, v1.2; owner and repository
        // come from this path, not from the one asked for, so a release of another repository is
        // reported under its own names.
        var part = reached.AbsolutePath.Trim('/').Split('/');
        if (part.Length < 3 || part[2] != "releases"
            || !ModInfoReader.IsGitHubName(part[0])
            || !ModInfoReader.IsGitHubName(part[1]))
            return new Step.Unexpected();
        // Exactly "/o/r/releases" is the releases list, where a repository without any release is
        // sent.
        if (part.Length == 3)
            return new Step.NoReleases();
        if (part.Length == 4 && part[3] == "latest")
            // The releases list passes through its own latest address:
            // follow it again rather than read it here.
            return new Step.Again(new Uri(
                reached.GetLeftPart(UriPartial.Path)));
        // A tag page needs "tag" and at least one more segment; any other path under releases is
        // Unexpected.
        if (part.Length < 5 || part[3] != "tag")
            return new Step.Unexpected();

        // The tag is the rest of the address; a tag may carry slashes of
        // its own, which the redirect writes back as %2F.
        var tag = Uri.UnescapeDataString(string.Join("/", part.Skip(4)));
        // A tag that is blank after unescaping, or longer than 200 characters, is refused; "%20"
        // unescapes to a space, trims to length 0 and ends as Unexpected.
        var length = tag.Trim().Length;
        if (length <= 0 || length > 200)
            return new Step.Unexpected();

        // GetLeftPart(UriPartial.Path) keeps scheme, host and path but drops any query or fragment
        // from the stored address.
        return new Step.Release(new LatestRelease.Found(
            part[0], part[1], tag, reached.GetLeftPart(UriPartial.Path)));
    }

    // What following one address can read into.
    private abstract record Step
    {
        public sealed record Release(LatestRelease.Found Latest) : Step;
        public sealed record NoReleases : Step;
        public sealed record Again(Uri Uri) : Step;
        public sealed record Unexpected : Step;
    }
}
