/*
 * Holds the outcome of a latest-release lookup as one of four nested records. Found carries the
 * release's details and Failed carries a reason.
 */
namespace ModManager.Core;

/// <summary>
/// The outcome of looking for a mod's latest release: <c>Checking</c>, <c>Found</c>,
/// <c>NoReleases</c> or <c>Failed</c>.
/// </summary>
public abstract record LatestRelease
{
    /// <summary>
    /// The private constructor means only the nested records can derive from this type, so the four
    /// outcomes are the only possible ones.
    /// </summary>
    private LatestRelease()
    {
    }

    /// <summary>The check is still running.</summary>
    public sealed record Checking : LatestRelease;

    /// <summary>The latest release: its owner and repository, its tag, and its page.</summary>
    public sealed record Found(string Owner, string Repository, string Tag, string PageUrl) : LatestRelease;

    /// <summary>The mod has no releases.</summary>
    public sealed record NoReleases : LatestRelease;

    /// <summary>The check failed, with the reason why.</summary>
    public sealed record Failed(string Reason) : LatestRelease;
}
