/*
 * Reads and writes the profiles file as lines of text, one share code per line starting with
 * "SLMM1-". Read returns the profiles that decode. Unread keeps every other non-blank line so
 * Write can put them back after the profiles. Put and Remove return new lists, matching names
 * case-insensitively.
 */
namespace ModManager.Core;

/// <summary>
/// The saved profiles, one share code per line, kept next to the library's other files.
/// </summary>
public static class ProfileShelf
{
    /// <summary>
    /// The cap applies when reading, writing and putting.
    /// </summary>
    public const int MaxProfiles = 100;

    /// <summary>
    /// Lines are trimmed, so "\r\n" endings still match the prefix. Lines that fail to decode are
    /// dropped, null text reads as empty, and only the first 100 decoded profiles are kept.
    /// </summary>
    public static IReadOnlyList<Profile> Read(string text) => (text ?? "")
        .Split('\n')
        .Select(line => line.Trim())
        .Where(line => line.StartsWith(ShareCode.Prefix, StringComparison.Ordinal))
        .Select(line => ShareCode.Read(line).Profile)
        .OfType<Profile>()
        .Take(MaxProfiles)
        .ToList();

    /// <summary>
    /// The lines on the profile list that are not profiles, kept word for word.
    /// </summary>
    public static IReadOnlyList<string> Unread(string text) => (text ?? "")
        .Split('\n')
        .Select(line => line.Trim())
        .Where(line => line.Length > 0
            && (!line.StartsWith(ShareCode.Prefix, StringComparison.Ordinal)
                || ShareCode.Read(line).Profile is null))
        .ToList();

    /// <summary>
    /// Profiles come first and the kept lines after, each ending in "\n". With nothing to write,
    /// the result is an empty string.
    /// </summary>
    public static string Write(
        IEnumerable<Profile> profiles, IEnumerable<string>? unread = null) =>
        string.Concat(
            profiles.Take(MaxProfiles).Select(profile => ShareCode.Write(profile) + "\n")
                .Concat((unread ?? []).Select(line => line + "\n")));

    /// <summary>
    /// A copy kept as a share code has to keep the profile it was made from, so one that the
    /// code cannot carry is not saved at all rather than saved for a while.
    /// </summary>
    public static bool FitsACode(Profile profile) =>
        ShareCode.Read(ShareCode.Write(profile)).Profile is not null;

    /// <summary>
    /// Keeps one name to one profile. Saving over a name replaces the older one.
    /// </summary>
    public static IReadOnlyList<Profile> Put(
        IReadOnlyList<Profile> shelf, Profile profile) =>
        shelf
            .Where(have => !string.Equals(
                have.Name, profile.Name, StringComparison.OrdinalIgnoreCase))
            .Append(profile)
            .OrderBy(have => have.Name, StringComparer.OrdinalIgnoreCase)
            .Take(MaxProfiles)
            .ToList();

    /// <summary>
    /// Removing a name that is not on the shelf returns an equal copy of the list.
    /// </summary>
    public static IReadOnlyList<Profile> Remove(
        IReadOnlyList<Profile> shelf, string name) =>
        shelf
            .Where(have => !string.Equals(have.Name, name, StringComparison.OrdinalIgnoreCase))
            .ToList();
}
