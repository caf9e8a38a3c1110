/*
 * Holds what a mod says about itself as an immutable record whose defaults mean nothing was
 * declared, so ModInfo.None is simply an empty instance. ModInfoReader.Read builds it and pairs it
 * with its messages in ModInfoRead. GitHubRepository, NexusId and UpdateRepository are not stored
 * but worked out from Links on every access. Each therefore reflects the first link of its kind
 * and depends on the exact URL shapes the reader builds.
 */
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
///     Everything the Mod Manager knows from a mod, read out of its metadata section.
/// </summary>
public sealed record ModInfo
{
    /// <summary>
    ///     The mod says nothing.
    /// </summary>
    public static readonly ModInfo None = new();

    /// <summary>
    /// Null when the key is absent, empty or longer than the reader allows.
    /// </summary>
    public string Author { get; init; }

    /// <summary>
    /// Null when the key is absent, empty or too long; otherwise the text as split by
    /// Wording.SplitDescription.
    /// </summary>
    public Description Description { get; init; }

    /// <summary>
    ///     Every link it declares, in the order they were read.
    /// </summary>
    public IReadOnlyList<ModLink> Links { get; init; } = [];

    /// <summary>
    /// Held as a Description, split the same way as the description text, and null under the same
    /// conditions.
    /// </summary>
    public Description Name { get; init; }

    /// <summary>
    ///     The mod's icon.
    /// </summary>
    public string Icon { get; init; }

    /// <summary>
    ///     The mod's banner picture.
    /// </summary>
    public string Banner { get; init; }

    /// <summary>
    ///     Fixed hotkeys the mod lists, each with its label.
    /// </summary>
    public IReadOnlyList<FixedHotkey> Hotkeys { get; init; } = [];

    /// <summary>
    /// Null both when undeclared and when the value named no category.
    /// </summary>
    public ModCategory? Category { get; init; }

    /// <summary>
    /// False unless the mod wrote true; a bad value also leaves it false.
    /// </summary>
    public bool IsLibrary { get; init; }

    /// <summary>
    ///     Game versions the mod works with, in the order the mod gave them.
    /// </summary>
    public IReadOnlyList<string> GameVersions { get; init; } = [];

    /// <summary>
    ///     Whether the mod may be checked for a newer version.
    /// </summary>
    public bool ChecksForUpdates { get; init; } = true;

    /// <summary>
    /// The enum's default value when the key is absent or not recognized.
    /// </summary>
    public ApplyMode SettingsApply { get; init; }

    /// <summary>
    ///     The mod's first link of the given kind, or <see langword="null"/> when it has none.
    /// </summary>
    public ModLink Link(LinkKind kind) =>
        Links.FirstOrDefault(link => link.Kind == kind);

    /// <summary>
    ///     The GitHub repository as owner/repository, or <see langword="null"/> when
    ///     it declared none.
    /// </summary>
    public string GitHubRepository
    {
        get
        {
            // Null for ModInfo.None and for any mod without a GitHub link.
            var url = Link(LinkKind.GitHub)?.Url;

            return url is null
                ? null
                : url[ModInfoReader.GitHubBase.Length..];
        }
    }

    /// <summary>
    ///     The mod's Nexus Mods page number, or <see langword="null"/> when it declared none.
    /// </summary>
    public int? NexusId
    {
        get
        {
            var url = Link(LinkKind.Nexus)?.Url;

            // Reads the digits after the last slash of the URL NexusUrl built. The reader allows
            // at most nine digits, so the number always fits an int; a value written as 0042 was
            // stored as .../mods/42 and gives 42.
            return url is not null
                && int.TryParse(url[(url.LastIndexOf('/') + 1)..], out var id)
                ? id
                : null;
        }
    }

    /// <summary>
    ///     The repository to look for a newer version on, as owner/repository, or
    ///     <see langword="null"/> when the mod does not opt in.
    /// </summary>
    public string UpdateRepository => ChecksForUpdates ? GitHubRepository : null;
}

/// <summary>
///     The result of reading a mod's metadata, with anything that was not a valid key
///     set aside rather than refused.
/// </summary>
public sealed record ModInfoRead(ModInfo Info, IReadOnlyList<string> Ignored);
