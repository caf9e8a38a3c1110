// The release notes of one repository: every release published after the
// one running, up to the latest, each with its notes as the author wrote
// them.
using System.Text.Json;
namespace ModManager.Core;

/// <summary>
/// Tag is kept exactly as published; Text has carriage returns removed, is trimmed, and is clipped
/// by Published.
/// </summary>
public sealed record ReleaseNote(string Tag, string Text);

public static class ReleaseNotes
{
    // A note longer than MaxLength is clipped, and at most MaxReleases
    // notes are kept.
    public const int MaxLength = 3000;
    public const int MaxReleases = 10;

    // The published releases of a repository, one page of thirty.
    public static Uri ListUri(LatestRelease.Found release)
        => new($"https://api.github.com/repos/{release.Owner}/{release.Repository}/releases?per_page=30");

    // What an answer to that address says.
    public static NotesState From(HttpAnswer answer, string installedVersion, string latestTag)
        => answer switch
        {
            HttpAnswer.Unreachable missing => new NotesState.Failed(missing.Reason),
            HttpAnswer.Answered { Status: 200 } found
                => Read(found.Body, installedVersion, latestTag),
            HttpAnswer.Answered { Status: 403 or 429 } => new NotesState.Busy(),
            HttpAnswer.Answered found => new NotesState.Failed($"GitHub answered {found.Status}"),
            _ => throw new InvalidOperationException("unknown HTTP answer"),
        };

    /// <summary>
    /// If either the installed version or the latest tag does not parse, nothing can be placed
    /// between them, so the result is Empty rather than Failed.
    /// </summary>
    private static NotesState Read(string json, string installedVersion, string latestTag)
    {
        var installed = ReleaseVersion.Parse(installedVersion);
        var latest = ReleaseVersion.Parse(latestTag);
        if (installed is null || latest is null)
            return new NotesState.Empty();

        List<(ReleaseVersion Version, ReleaseNote Note)> published;
        // Malformed JSON from JsonDocument.Parse and a non-array root thrown by Published both
        // arrive here as JsonException and become Failed; other exceptions are not caught.
        try { published = Published(json); }
        catch (JsonException error) { return new NotesState.Failed($"GitHub sent notes that could not be read: {error.Message}"); }

        // Only what was actually released since the running version,
        // and not past the latest one found: a release cut after the
        // list was read belongs to the next check, not to this one.
        var notes = published
            .Where(release => release.Version.CompareTo(installed) > 0
                              && release.Version.CompareTo(latest) <= 0)
            .OrderByDescending(release => release.Version)
            .Select(release => release.Note)
            .Take(MaxReleases)
            .ToList();
        // Empty covers both no release in the range and every release in it being dropped for an
        // unreadable tag or empty notes. The list is a single page of thirty, so releases beyond
        // it are never seen, and Take after the descending sort keeps the newest ten.
        return notes.Count is 0 ? new NotesState.Empty() : new NotesState.Ready(notes);
    }

    private static List<(ReleaseVersion Version, ReleaseNote Note)> Published(string json)
    {
        // The document is disposed on return; only strings taken out of it live on in the result.
        using var document = JsonDocument.Parse(json);
        var published = new List<(ReleaseVersion, ReleaseNote)>();
        // An object answer, for instance an error message, is not a list and fails the whole read.
        if (document.RootElement.ValueKind is not JsonValueKind.Array)
            throw new JsonException("the answer is not a list of releases");
        foreach (var release in document.RootElement.EnumerateArray())
        {
            // Entries that are not objects are skipped silently rather than failing the list.
            if (release.ValueKind is not JsonValueKind.Object) continue;
            // A draft is not released and a pre-release is not what
            // anyone on that channel installs, so neither is a note.
            if (IsTrue(release, "draft") || IsTrue(release, "prerelease")) continue;
            var tag = StringOf(release, "tag_name");
            // A missing or non-string body becomes empty, and removing "\r" turns CRLF line ends
            // into plain LF.
            var notes = (StringOf(release, "body") ?? "").Replace("\r", "").Trim();
            if (tag is null) continue;
            var version = ReleaseVersion.Parse(tag);
            // A release whose tag does not parse or whose notes are empty never produces a note.
            if (version is null || notes.Length is 0) continue;
            // A 3500-character note keeps its first 3000 characters, loses trailing whitespace and
            // gains "\n...", so a kept text can reach 3004 characters.
            published.Add((version, new ReleaseNote(tag,
                notes.Length <= MaxLength ? notes : notes[..MaxLength].TrimEnd() + "\n...")));
        }
        return published;
    }

    /// <summary>
    /// Null when the property is missing or is not a JSON string, JSON null included.
    /// </summary>
    private static string? StringOf(JsonElement element, string name)
        => element.TryGetProperty(name, out var value) && value.ValueKind is JsonValueKind.String
            ? value.GetString() : null;

    // A flag that is absent or not true is not set.
    private static bool IsTrue(JsonElement element, string name)
        => element.TryGetProperty(name, out var value)
           && value.ValueKind is JsonValueKind.True;
}
