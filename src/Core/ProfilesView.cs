/*
 * Holds what the profile screen shows: the saved profiles, one checked profile, and an optional
 * problem and note.
 */
namespace ModManager.Core;

/// <summary>
/// Everything the profile screen shows.
/// </summary>
public sealed record ProfilesView(
    IReadOnlyList<Profile> Saved,
    ProfileCheck? Check,
    BilingualText? Problem,
    BilingualText? Note)
{
    public static readonly ProfilesView Empty =
        new([], null, null, null);
}
