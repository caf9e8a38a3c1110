/*
 * Models the three outcomes of fetching a mod's game version list, so a caller switches over
 * Missing, Found or Failed; Found keeps the raw text beside what was parsed from it, so both can
 * be shown.
 */
namespace ModManager.Core;

/// <summary>
/// The answer on <c>game-versions.txt</c> in a mod source's own repository: there is no
/// list, the request failed or the server refused, or there is a list and how it reads.
/// </summary>
public abstract record GameVersionListAnswer
{
    /// <summary>
    /// The private constructor lets only the nested records derive, so these three cases are the
    /// whole set.
    /// </summary>
    private GameVersionListAnswer()
    {
    }

    /// <summary>
    /// Nobody keeps a game version list for this mod yet.
    /// </summary>
    public sealed record Missing : GameVersionListAnswer;

    /// <summary>
    /// The list came back, with its text and what was read out of it.
    /// </summary>
    public sealed record Found(string Text, GameVersionListRead Read) : GameVersionListAnswer;

    /// <summary>
    /// The request did not come back at all, or came back with something other than the
    /// file.
    /// </summary>
    public sealed record Failed(string Reason) : GameVersionListAnswer;
}
