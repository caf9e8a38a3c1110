/*
 * Models the changelog box as a closed set of states and does the two pure steps around a fetch.
 * TextUri turns a card's link into an https address of a .md or .txt file, rewriting a GitHub blob
 * link to its raw file. The caller fetches that address, and From maps the answer to Ready, Failed
 * or a reason. NotAsked, None and Loading are never produced here; they come from outside these
 * methods.
 */
namespace ModManager.Core;

/// <summary>What the mod page's changelog box holds, including how it got there: pages that cannot be reached say so; the box is never allowed to look empty or frozen. Carried by <see cref="BrowseMod"/> and <see cref="ModEntry"/>.</summary>
public abstract record ChangelogState
{
    /// <summary>
    /// The private constructor lets only the nested records derive, so the set of states stays
    /// closed.
    /// </summary>
    private ChangelogState()
    {
    }

    /// <summary>Never asked for yet.</summary>
    public sealed record NotAsked : ChangelogState;

    /// <summary>No changelog to fetch — the box reads "No changelog."</summary>
    public sealed record None : ChangelogState;

    /// <summary>The page is being fetched; the box says so instead of staying empty.</summary>
    public sealed record Loading : ChangelogState;

    /// <summary>The changelog text, with Unix line endings and cut to <see cref="Changelogs.MaxLength"/>.</summary>
    public sealed record Ready(string Text) : ChangelogState;

    /// <summary>The page could not be reached, and the box names why.</summary>
    public sealed record Failed(string Reason) : ChangelogState;
}

/// <summary>Turning a changelog link into the address to fetch, and the answer to that GET into what the box says. Pure.</summary>
public static class Changelogs
{
    public const int MaxLength = 200_000;

    /// <summary>The address a card's changelog link resolves to, or null when it is not an https link (without user info) to a text file: .md or .txt. A github.com blob link resolves to its raw text; any other github.com link is null.</summary>
    public static Uri? TextUri(string? link)
    {
        // Null, relative, non-https links and links with user info are all dropped.
        if (link == null || !Uri.TryCreate(link, UriKind.Absolute, out var uri) || uri.Scheme != Uri.UriSchemeHttps || uri.UserInfo.Length > 0)
        {
            return null;
        }

        // A github.com link is decided by GitHubRaw alone; any other host only needs a path ending
        // in .md or .txt.
        return uri.Host.Equals("github.com", StringComparison.OrdinalIgnoreCase) ? GitHubRaw(uri) : IsTextFile(uri.AbsolutePath) ? uri : null;
    }

    /// <summary>What an answer from the changelog host says for the box.</summary>
    public static ChangelogState From(HttpAnswer answer) => answer switch
    {
        HttpAnswer.Unreachable unreachable => new ChangelogState.Failed(unreachable.Reason),
        HttpAnswer.Answered { Status: 200 } answered => new ChangelogState.Ready(Cut(answered.Body.Replace("\r\n", "\n"))),
        HttpAnswer.Answered { Status: 404 } => new ChangelogState.Failed("the changelog is not at that address"),
        HttpAnswer.Answered answered => new ChangelogState.Failed("the server answered " + answered.Status),
        _ => throw new ArgumentOutOfRangeException(nameof(answer), answer, null),
    };

    private static Uri? GitHubRaw(Uri uri)
    {
        // "/o/r/blob/main/CHANGELOG.md" splits into five parts, and the result is the raw host
        // with o, r, then main/CHANGELOG.md, dropping "blob". With fewer than five parts there is
        // no file after the branch, so the link is null.
        string[] parts = uri.AbsolutePath.Trim('/').Split('/');
        return parts.Length < 5 || parts[2] != "blob" || !ModInfoReader.IsGitHubName(parts[0]) || !ModInfoReader.IsGitHubName(parts[1]) || !IsTextFile(uri.AbsolutePath)
            ? null
            : new Uri("https://raw.githubusercontent.com/" + parts[0] + "/" + parts[1] + "/" + string.Join("/", parts, 3, parts.Length - 3));
    }

    private static bool IsTextFile(string path) => path.EndsWith(".md", StringComparison.OrdinalIgnoreCase) || path.EndsWith(".txt", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// The text is cut after line endings are normalised, and the added "\n..." makes a cut text
    /// four characters longer than MaxLength.
    /// </summary>
    private static string Cut(string answer) => answer.Length > MaxLength ? answer[..MaxLength] + "\n..." : answer;
}
