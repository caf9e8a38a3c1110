/*
 * Validates the catalogue's file and page names and builds every mirror address from one fixed
 * root. Because neither kind of name can contain a slash, catalogue text only ever fills the last
 * segment of a path the code chooses.
 */
using System.Text.RegularExpressions;

namespace ModManager.Core;

/// <summary>
/// Where the wiki's copies live, and what it is allowed to call them.
///
/// <c>file</c> has to be a file name and <c>slug</c> a page name, and every
/// address behind them is built here, against these constants.
/// </summary>
public static class MirrorAddress
{
    /// <summary>The mirror's host.</summary>
    public const string Host = "sldb.core-directive.com";

    /// <summary>
    /// Ends in a slash, which the appended paths and the offset in ForLanguage both rely on.
    /// </summary>
    private const string Root = "https://" + Host + "/";

    /// <summary>The catalogue file itself, at the root of the wiki's downloads.</summary>
    public static readonly Uri Index = new(Root + "downloads/index.json");

    /// <summary>Whether <paramref name="name"/> is a file name this catalogue may use.</summary>
    public static bool IsFileName(string name) => FileName.IsMatch(name) && !name.Contains("..");

    /// <summary>Whether <paramref name="slug"/> is a page name this catalogue may use.</summary>
    public static bool IsSlug(string slug) => Slug.IsMatch(slug);

    /// <summary>
    /// The address of a mirrored build, under the mirror's downloads.
    /// </summary>
    public static Uri FileUri(string file) => new(Root + "downloads/mods/" + file);

    /// <summary>
    /// The English page of a listed mod.
    /// </summary>
    public static string ModPage(string slug) => Root + "en/mods/" + slug + "/";

    /// <summary>
    /// The same page in Chinese, when it is an English page on this mirror;
    /// any other address is returned untouched.
    /// </summary>
    public static string ForLanguage(string url, bool isChinese)
    {
        // Ordinal prefix match, so only English pages under this root are rewritten.
        if (!isChinese || !url.StartsWith(Root + "en/", StringComparison.Ordinal))
        {
            return url;
        }

        // Root.Length + 3 skips "en/", so Root + "en/mods/x/" becomes Root + "zh/mods/x/".
        return Root + "zh/" + url[(Root.Length + 3)..];
    }

    /// <summary>
    /// Must start with a letter or digit and end in lowercase ".zip", so FileUri stays inside
    /// downloads/mods/.
    /// </summary>
    private static readonly Regex FileName = new(
        @"^[A-Za-z0-9][A-Za-z0-9._-]{0,150}\.zip$",
        RegexOptions.CultureInvariant);

    private static readonly Regex Slug = new(
        "^[a-z0-9][a-z0-9-]{0,80}$",
        RegexOptions.CultureInvariant);
}
