/*
 * Turns a mod's raw metadata pairs into a ModInfo plus a list of human-readable messages about
 * anything that was refused. Read first copies the relevant keys into a dictionary, keeping the
 * first value of each and trimming it. Each field then goes through a small helper that treats an
 * absent or empty value as undeclared. A malformed value instead appends a message to one shared
 * ignored list and yields null or empty. Messages appear in the order the fields are evaluated,
 * then unknown keys follow. The keyNames list is only used when hotkeys are normalized.
 */
using System;
using System.Collections.Generic;

using System.Linq;

namespace ModManager.Core;

/// <summary>
///     Reads the keys a mod may declare in its own metadata section to describe
///     itself to the Mod Manager: author, description, links, updates and settings apply mode.
///
///     Every key is optional. A key that is missing or malformed simply is not shown,
///     so a mod that says nothing still loads normally and is listed without any of this,
///     and a typo in one key does not take the others down with it.
///
///     Keys are matched exactly, and unknown keys are only reported, so adding
///     one later cannot break a mod already using an older set.
/// </summary>
public static class ModInfoReader
{
    /// <summary>
    ///     Every key the Mod Manager understands starts with this.
    /// </summary>
    public const string Prefix = "ModManager.";

    /// <summary>
    /// Matched ordinally, so case matters: a key differing only in case is never read as this one.
    /// </summary>
    public const string DescriptionKey = Prefix + "Description";
    public const string AuthorKey = Prefix + "Author";
    public const string NexusIdKey = Prefix + "NexusId";
    public const string GitHubKey = Prefix + "GitHub";
    public const string WebsiteKey = Prefix + "Website";
    public const string IssuesKey = Prefix + "Issues";
    public const string NameKey = Prefix + "Name";
    public const string IconKey = Prefix + "Icon";
    public const string BannerKey = Prefix + "Banner";
    public const string ChangelogKey = Prefix + "Changelog";
    public const string HotkeysKey = Prefix + "Hotkeys";
    public const string CategoryKey = Prefix + "Category";
    public const string LibraryKey = Prefix + "Library";
    public const string GameVersionKey = Prefix + "GameVersion";
    public const string CheckForUpdatesKey = Prefix + "CheckForUpdates";
    public const string SettingsKey = Prefix + "Settings";

    /// <summary>
    ///     A repository address, used to find a GitHub repository for a mod that
    ///     declares no GitHub key of its own.
    /// </summary>
    public const string RepositoryUrlKey = "RepositoryUrl";

    /// <summary>
    /// ModInfo.GitHubRepository strips exactly this many characters, so every GitHub link must be
    /// built with this prefix.
    /// </summary>
    public const string GitHubBase = "https://github.com/";

    /// <summary>
    /// Limits count characters after trimming; a value over its limit is dropped whole and
    /// reported, never truncated. MaxIconLength serves both icon and banner.
    /// </summary>
    private const int MaxAuthorLength = 80;
    private const int MaxNameLength = 160;
    private const int MaxDescriptionLength = 1000;
    private const int MaxIconLength = 200;
    private const int MaxGameVersions = 10;
    private const int MaxHotkeys = 30;
    private const int MaxHotkeysLength = 3000;
    private const int MaxHotkeyLabelLength = 160;
    /// <summary>
    /// The Nexus id is appended straight onto this address.
    /// </summary>
    private const string NexusGame = "https://www.nexusmods.com/survivallog/mods/";

    /// <summary>
    /// A collected prefixed key missing from this list is reported as unknown even if a field reads
    /// it, so a new key constant must also be added here.
    /// </summary>
    private static readonly string[] Known =
    [
        DescriptionKey, AuthorKey, NexusIdKey, GitHubKey, WebsiteKey, IssuesKey,
        ChangelogKey, NameKey, IconKey, BannerKey, HotkeysKey, CategoryKey,
        LibraryKey, GameVersionKey, CheckForUpdatesKey, SettingsKey
    ];

    /// <summary>
    ///     Where a key is given more than once, the first one wins.
    /// </summary>
    public static ModInfoRead Read(
        IEnumerable<KeyValuePair<string, string>> metadata,
        IReadOnlyList<string> keyNames)
    {
        // Ordinal comparison keeps keys that differ only in case apart, so ModManager.author is
        // collected and later reported as unknown.
        var values = new Dictionary<string, string>(StringComparer.Ordinal);
        var ignored = new List<string>();

        foreach (var (key, value) in metadata)
        {
            // Keys outside the prefix, other than RepositoryUrl, are skipped silently and never
            // reported; the ContainsKey check is what makes the first duplicate win.
            if ((key.StartsWith(Prefix, StringComparison.Ordinal) 
                 || key == RepositoryUrlKey) 
                && !values.ContainsKey(key))
            {
                // A null value becomes empty, and every helper treats empty as undeclared, so it
                // produces no message.
                values[key] = (value ?? "").Trim();
            }
        }

        // The order of these initializers is the order their messages land in the ignored list.
        var info = new ModInfo
        {
            Author = Text(values, AuthorKey, MaxAuthorLength, ignored),
            Description = Text(values, DescriptionKey, MaxDescriptionLength, ignored) is { } description
                ? Wording.SplitDescription(description)
                : null,
            Links = Links(values, ignored),
            Name = Text(values, NameKey, MaxNameLength, ignored) is { } name
                ? Wording.SplitDescription(name)
                : null,
            Icon = Text(values, IconKey, MaxIconLength, ignored),
            Banner = Text(values, BannerKey, MaxIconLength, ignored),
            Hotkeys = Text(values, HotkeysKey, MaxHotkeysLength, ignored) is { } raw
                ? HotkeysOf(raw, keyNames, ignored)
                : [],
            Category = Parsed(values, CategoryKey, CategoryOf,
                $"one of {string.Join(", ", Enum.GetNames(typeof(ModCategory)))}", ignored),
            IsLibrary = Parsed(values, LibraryKey, BoolOf, "true or false", ignored) ?? false,
            GameVersions = GameVersionsOf(values, ignored),
            ChecksForUpdates = Parsed(values, CheckForUpdatesKey, BoolOf, "true or false", ignored) ?? true,
            SettingsApply = Parsed(values, SettingsKey, ApplyOf, "Live or Restart", ignored) ?? default
        };

        // RepositoryUrl is excluded here because it lacks the prefix and so is not in Known, yet
        // it was collected on purpose.
        foreach (var key in values.Keys
                     .Where(key => key != RepositoryUrlKey && !Known.Contains(key)))
        {
            ignored.Add($"{key} is not a key the Mod Manager knows");
        }

        return new(info, ignored);
    }

    /// <summary>
    ///     Whether a mod's settings take effect live or only after a restart.
    /// </summary>
    public static ApplyMode? ApplyOf(string value) => value.ToLowerInvariant() switch
    {
        "live" => ApplyMode.Live,
        "restart" => ApplyMode.Restart,
        _ => null
    };

    /// <summary>
    ///     What kind of mod a tag names, matched without regard to case and with
    ///     spaces, dashes and underscores left out, so <c>HealthAndBuffs</c>,
    ///     <c>health-and-buffs</c> and <c>HEALTH AND BUFFS</c> are all the same tag.
    /// </summary>
    public static ModCategory? CategoryOf(string value)
    {
        // Strips separators before comparing, so health-and_buffs becomes healthandbuffs and
        // matches HealthAndBuffs ignoring case; a value made only of separators matches nothing.
        var name = new string(value.Where(c => c != ' ' && c != '-' && c != '_').ToArray());

        // Compares against each member's name in declaration order and returns the first match, so
        // a numeric value such as 3 never selects a category.
        foreach (ModCategory category in Enum.GetValues(typeof(ModCategory)))
        {
            if (string.Equals(category.ToString(), name, StringComparison.OrdinalIgnoreCase))
            {
                return category;
            }
        }

        return null;
    }

    /// <summary>
    ///     The game versions a mod works with, separated by commas. A value that is
    ///     not a version, or more than <see cref="MaxGameVersions"/> of them, fails
    ///     the whole key, so a mistyped list is not half shown.
    /// </summary>
    private static IReadOnlyList<string> GameVersionsOf(
        Dictionary<string, string> values,
        List<string> ignored)
    {
        // An absent or empty key means none declared and adds no message.
        if (!values.TryGetValue(GameVersionKey, out var raw) || raw.Length == 0)
        {
            return [];
        }

        // Blank entries are dropped, so 1.1, ,1.2 yields two versions; a value of only commas
        // yields none and falls through to the report below.
        var parts = raw.Split(',')
            .Select(part => part.Trim())
            .Where(part => part.Length > 0)
            .ToList();

        // Each part must pass GameVersion.IsVersion; eleven valid versions, or one bad one, reject
        // the whole key and keep nothing.
        if (parts.Count is > 0 and <= MaxGameVersions 
            && parts.All(GameVersion.IsVersion))
        {
            return parts;
        }

        ignored.Add(
            $"{GameVersionKey} must be up to {MaxGameVersions} game versions separated by"
            + $" commas, such as 1.1.18902, not \"{raw}\"");
        return [];
    }

    /// <summary>
    ///     Pairs separated by <c>;</c>, each pair being the keys, a <c>=</c>, then
    ///     what the keys do, so
    ///     <c>F11 + LeftControl=Open the console;LeftAlt + End=Go home</c>
    ///     is two hotkeys. A pair that is not one, or names a key that is not known,
    ///     is ignored on its own rather than taking the others with it.
    /// </summary>
    private static IReadOnlyList<FixedHotkey> HotkeysOf(
        string value,
        IReadOnlyList<string> keyNames,
        List<string> ignored)
    {
        var hotkeys = new List<FixedHotkey>();

        // Blank pairs are skipped, so `F11 + LeftControl=Open the console ;`
        // still registers the hotkey.
        foreach (var part in value.Split(';')
                     .Select(part => part.Trim())
                     .Where(part => part.Length > 0))
        {
            // Only the first = splits, so F1=a=b has keys F1 and the label a=b.
            var split = part.IndexOf('=');
            // A null result from KeyChords.Normalize, or no = at all, marks the entry invalid.
            var keys = split < 0 ? null : KeyChords.Normalize(part[..split], keyNames);
            var text = split < 0 ? "" : part[(split + 1)..].Trim();

            // The label limit is checked before bars become line breaks.
            if (keys is null || text.Length == 0 || text.Length > MaxHotkeyLabelLength)
            {
                ignored.Add($"{HotkeysKey} entry \"{part}\" must be keys=label,"
                    + $" such as F11 + LeftControl=Open the console, with a label of"
                    + $" up to {MaxHotkeyLabelLength} characters");

                continue;
            }

            // The limit is checked only once an entry is valid, so the first valid entry past 30
            // stops the loop. Entries after it are not examined or reported.
            if (hotkeys.Count == MaxHotkeys)
            {
                ignored.Add($"{HotkeysKey} lists more than {MaxHotkeys} hotkeys;"
                    + $" the rest are not shown");
                break;
            }

            // A bar stands in for a line break, since a mod's value cannot hold
            // one; everything else is printed as the mod wrote it.
            hotkeys.Add(new(keys, Wording.SplitDescription(text.Replace('|', '\n'))));
        }

        return hotkeys;
    }

    /// <summary>
    /// Case-insensitive, so True and FALSE work; yes, 1 and the like are refused.
    /// </summary>
    private static bool? BoolOf(string value) => value.ToLowerInvariant() switch
    {
        "true" => true,
        "false" => false,
        _ => null
    };

    /// <summary>
    ///     Applies <paramref name="parse"/> to a mod's value. Absent means no opinion,
    ///     and an unrecognized value is reported and is no opinion too, so the mod
    ///     keeps the default instead of losing its other keys over this one.
    /// </summary>
    private static T? Parsed<T>(
        Dictionary<string, string> values,
        string key,
        Func<string, T?> parse,
        string expected,
        List<string> ignored) where T : struct
    {
        // Empty is treated as absent, so a key written with no value is silent rather than
        // reported.
        if (!values.TryGetValue(key, out var value) || value.Length == 0)
        {
            return null;
        }

        var parsed = parse(value);

        // The message quotes the trimmed value the mod gave.
        if (parsed is null)
        {
            ignored.Add($"{key} must be {expected}, not \"{value}\"");
        }

        // Null on failure lets each caller's ?? supply its default.
        return parsed;
    }

    private static string Text(
        Dictionary<string, string> values,
        string key,
        int maxLength,
        List<string> ignored)
    {
        // Null here means undeclared and adds no message.
        if (!values.TryGetValue(key, out var value) || value.Length == 0)
        {
            return null;
        }

        if (value.Length <= maxLength)
        {
            return value;
        }

        // The over-long value is dropped and the field stays null.
        ignored.Add($"{key} is longer than {maxLength.ToString()} characters");
        return null;
    }

    private static IReadOnlyList<ModLink> Links(
        Dictionary<string, string> values,
        List<string> ignored)
    {
        // Links come out in this fixed order whatever order the metadata used: Nexus, GitHub,
        // Website, Issues, Changelog.
        var links = new List<ModLink>();

        AddLink(links, values, NexusIdKey, LinkKind.Nexus, NexusUrl,
            "a whole number, the id in the mod's Nexus Mods address", ignored);

        // A present but invalid GitHub key is reported and adds no link, so the RepositoryUrl
        // fallback below still runs.
        AddLink(links, values, GitHubKey, LinkKind.GitHub, GitHubUrl,
            "owner/repository", ignored);

        // Without a GitHub key, the GitHub link is taken from RepositoryUrl.
        // A repository anywhere else adds no link at all.
        if (links.All(link => link.Kind != LinkKind.GitHub)
            && values.TryGetValue(RepositoryUrlKey, out var repository)
            && GitHubUrlFromAddress(repository) is { } address)
        {
            // A RepositoryUrl that is not a usable GitHub address is dropped without any message.
            links.Add(new(LinkKind.GitHub, address));
        }

        // Website, Issues and Changelog share one validator, so each accepts exactly the same
        // addresses.
        AddLink(links, values, WebsiteKey, LinkKind.Website, WebsiteUrl,
            "a full http or https address", ignored);
        AddLink(links, values, IssuesKey, LinkKind.Issues, WebsiteUrl,
            "a full http or https address", ignored);
        AddLink(links, values, ChangelogKey, LinkKind.Changelog, WebsiteUrl,
            "a full http or https address", ignored);

        return links;
    }

    private static void AddLink(
        List<ModLink> links,
        Dictionary<string, string> values,
        string key,
        LinkKind kind,
        Func<string, string> urlOf,
        string expected,
        List<string> ignored)
    {
        // Absent or empty adds neither a link nor a message.
        if (!values.TryGetValue(key, out var value) || value.Length == 0)
        {
            return;
        }

        // A validator signals rejection by returning null.
        if (urlOf(value) is { } url)
        {
            links.Add(new(kind, url));
            return;
        }

        ignored.Add($"{key} must be {expected}, not \"{value}\"");
    }

    /// <summary>
    ///     A Nexus Mods page, where the game is fixed and only the id varies.
    ///     The id is digits only, so it cannot smuggle in another address.
    /// </summary>
    private static string NexusUrl(string value)
    {
        // One to nine digits always fits an int, which ModInfo.NexusId relies on. An all-zero id
        // is refused, and 00123 becomes .../mods/123.
        var allDigits = value.Length is > 0 and <= 9
            && value.All(c => c is >= '0' and <= '9')
            && value.Any(c => c != '0');

        return !allDigits ? null : NexusGame + value.TrimStart('0');
    }

    /// <summary>
    ///     A GitHub repository, given as <c>owner/repository</c>. Spaces, address
    ///     characters and a second level are all refused, so the link can only ever
    ///     open a repository on GitHub.
    /// </summary>
    private static string GitHubUrl(string value)
    {
        // A trailing slash, as in owner/repo/, makes a third empty part and is refused.
        var parts = value.Split('/');

        return parts.Length == 2 && parts.All(IsGitHubName)
            ? $"{GitHubBase}{parts[0]}/{parts[1]}"
            : null;
    }

    /// <summary>
    ///     Turns an https GitHub repository address, possibly ending in <c>.git</c>,
    ///     into <see cref="GitHubUrl"/>'s own form.
    /// </summary>
    private static string GitHubUrlFromAddress(string value)
    {
        // Only https is accepted, and any user info in the address rejects it.
        if (!Uri.TryCreate(value, UriKind.Absolute, out var uri)
            || uri.Scheme != Uri.UriSchemeHttps
            || uri.UserInfo.Length > 0)
        {
            return null;
        }

        // The host check ignores case; any other host, including other GitHub subdomains, gives
        // null.
        if (!uri.Host.Equals("github.com", StringComparison.OrdinalIgnoreCase)
            && !uri.Host.Equals("www.github.com", StringComparison.OrdinalIgnoreCase))
        {
            return null;
        }

        // Trimming slashes lets /owner/repo/ become two parts, while /owner/repo/tree/main gives
        // four and is refused. Query and fragment are not part of AbsolutePath and are dropped.
        var parts = uri.AbsolutePath.Trim('/').Split('/');

        if (parts.Length != 2)
        {
            return null;
        }

        // Removes a .git ending in any case, so repo.GIT becomes repo; a name that was only .git
        // becomes empty and is then refused.
        var repository = parts[1].EndsWith(".git", StringComparison.OrdinalIgnoreCase)
            ? parts[1][..^".git".Length]
            : parts[1];

        // Passing the result through GitHubUrl applies the same character rules and the same
        // output form as the GitHub key.
        return GitHubUrl($"{parts[0]}/{repository}");
    }

    /// <summary>
    ///     Letters, digits, <c>.</c>, <c>-</c> and <c>_</c>, which is every
    ///     character a GitHub account name or a repository name may contain.
    /// </summary>
    public static bool IsGitHubName(string part) =>
        part.Length is > 0 and <= 100
        && part != "."
        && part != ".." && part.All(c => c is >= 'A' and <= 'Z'
            or >= 'a' and <= 'z'
            or >= '0' and <= '9'
            or '-' or '_' or '.');

    /// <summary>
    ///     An address that must be a normal web one, rather than a
    ///     <c>file:</c> or <c>mailto:</c> one that would reach other things.
    /// </summary>
    private static string WebsiteUrl(string value)
    {
        // Relative addresses fail here.
        if (!Uri.TryCreate(value, UriKind.Absolute, out var uri))
        {
            return null;
        }

        // Any scheme other than http or https is refused.
        if (uri.Scheme != Uri.UriSchemeHttps && uri.Scheme != Uri.UriSchemeHttp)
        {
            return null;
        }

        // AbsoluteUri returns the parsed form, so the stored link can differ from what the mod
        // wrote, for example a lowercased host or a bare host gaining a trailing slash.
        return uri.UserInfo.Length > 0 || uri.Host.Length == 0 ? null : uri.AbsoluteUri;
    }
}
