/*
 * Builds GitHub API addresses for a mod's repository, either by owner and name or by the numeric
 * repository id that survives renames, and reads a release's tag and a repository's id out of API
 * answers. Format and Parse both use the invariant culture, so a stored id round-trips unchanged.
 * TagFrom and IdFrom return null for malformed or unexpected JSON rather than throwing. The two
 * message helpers build the text the player sees when a release is missing from the pinned
 * repository or the saved id cannot be used.
 */
using System;
using System.Globalization;
using System.Text;
using System.Text.Json;

namespace ModManager.Core;

/// <summary>
/// Which GitHub repository a mod is recorded as coming from - the numeric id GitHub gives a repository,
/// and which repository's releases an update may use.
///
/// A repository on GitHub is both a name and a number, and the number is the one that does not change: the
/// name <c>owner/repo</c>, a repository's own URL and a release's download URL all become somebody else's
/// when the repository is renamed or given away, but its id does not.
/// </summary>
public static class RepositoryPin
{
    /// <summary>
    /// The name a manifest declares, or the release's own <c>owner/repository</c> where there is none.
    /// </summary>
    public static string KeyOf(string? declared, LatestRelease.Found release) =>
        declared ?? release.Owner + "/" + release.Repository;

    /// <summary>
    /// Where the repository a release was found in is, by its owner and name.
    /// </summary>
    public static Uri RepositoryUri(LatestRelease.Found release) =>
        RepositoryUri(release.Owner + "/" + release.Repository);

    /// <summary>
    /// Where <paramref name="repository" /> is, on the GitHub API (<c>api.github.com</c>).
    /// </summary>
    public static Uri RepositoryUri(string repository) =>
        new("https://api.github.com/repos/" + repository);

    /// <summary>
    /// A repository's latest release, by its id rather than by where it is now.
    /// </summary>
    public static Uri LatestUri(long repositoryId) =>
        new("https://api.github.com/repositories/" + Format(repositoryId) + "/releases/latest");

    /// <summary>
    /// A release of a repository, by its id and by its tag.
    /// </summary>
    public static Uri ReleaseUri(long repositoryId, string tag) =>
        new("https://api.github.com/repositories/" + Format(repositoryId) + "/releases/tags/" + Uri.EscapeDataString(tag));

    /// <summary>
    /// A release record's own <c>tag_name</c>, or null where there is no such field or no usable value in it.
    /// </summary>
    public static string? TagFrom(string json)
    {
        // Only JsonException is caught, so a body that is not JSON, or is cut off mid-value, ends
        // as null rather than an exception.
        try
        {
            // Disposing the document returns its pooled buffers; GetString copies the tag into a
            // new string first, so the returned value outlives the document.
            using var document = JsonDocument.Parse(json);

            // A tag is a non-empty string of at most 100 characters; a truncated body that happened to
            // parse, or a record with no string where a tag was announced, is not a tag.
            return document.RootElement.ValueKind == JsonValueKind.Object &&
                document.RootElement.TryGetProperty("tag_name", out var tag) &&
                tag.ValueKind == JsonValueKind.String &&
                   tag.GetString() is { Length: > 0 and <= 100 } value
                ? value
                : null;
        }
        catch (JsonException)
        {
            // Malformed JSON and a record without a usable tag both give null, so the caller
            // cannot tell them apart.
            return null;
        }
    }

    /// <summary>
    /// The positive repository id an answer names for itself, or null where there is none.
    /// </summary>
    public static long? IdFrom(string json)
    {
        try
        {
            // Disposed on leaving the block, as in TagFrom; the id is copied into a long before
            // that.
            using var document = JsonDocument.Parse(json);

            // TryGetInt64 fails on a fraction or a number beyond long's range, so 1.5 and 1e30
            // give null. The value > 0 test turns away 0 and -7. A quoted "42" is a String, not a
            // Number, and is refused as well.
            return document.RootElement.ValueKind == JsonValueKind.Object &&
                document.RootElement.TryGetProperty("id", out var id) &&
                id.ValueKind == JsonValueKind.Number && id.TryGetInt64(out var value) && value > 0
                    ? value
                    : null;
        }
        catch (JsonException)
        {
            // As in TagFrom, unparsable input gives the same null as a missing or invalid id.
            return null;
        }
    }

    /// <summary>
    /// Read an id back out of <see cref="Format" />'s form, for a manifest this build did not write.
    ///
    /// Digits only, with no sign: only a positive id is accepted. Surrounding whitespace is trimmed.
    /// </summary>
    public static long? Parse(string text) =>
        long.TryParse(text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out var id) && id > 0
            ? id
            : null;

    /// <summary>The form the id is stored and rendered in - and read back out of, validated, by <see cref="Parse" />.</summary>
    public static string Format(long repositoryId) =>
        repositoryId.ToString(CultureInfo.InvariantCulture);

    /// <summary>A release's tag that is not among the pinned repository's releases.</summary>
    public static string NotInPinned(string tag) =>
        $"release {tag} is not in the GitHub repository this mod's earlier updates came from, so that repository may have been replaced";

    /// <summary>
    /// A pinned repository whose saved id could not be used, with how to reset it.
    /// </summary>
    public static string Unusable(string path, string problem) =>
        $"the saved number of its GitHub repository could not be used ({problem}). If you trust the repository, delete {path} and start the game again";
}
