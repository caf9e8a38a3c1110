/*
 * Parses the game's version text and decides whether a mod's listed versions cover the running
 * game. FromVersionFile turns a version file into the running version string, checking it with
 * IsVersion, and that string is what IsMadeFor compares against. IsKnownToWork reuses IsMadeFor on
 * the made-for and listed-as-working builds together. Every method is static and shares no state.
 */
using System.Linq;

namespace ModManager.Core;

/// <summary>Reads out game versions, and checks one against what a mod says it was made for.</summary>
/// <remarks>
///  <para>Pure functions; nothing here touches the game <c>.dll</c>s.</para>
/// </remarks>
public static class GameVersion
{
    /// <summary>True for a game version: one to four groups of digits, separated by dots.</summary>
    /// <remarks>
    ///  <para>This is a pattern match on the text, not a number. Each group holds one to nine
    ///  digits.</para>
    /// </remarks>
    public static bool IsVersion(string text)
    {
        // Split always returns at least one piece, so empty text gives one empty group, which
        // fails the length check; "3..1" fails the same way.
        string[] parts = text.Split('.');

        return parts.Length is >= 1 and <= 4
            && parts.All(part => part.Length is > 0 and <= 9
                && part.All(c => c is >= '0' and <= '9'));
    }

    /// <summary>The version a game version file says, or null when its first line is not a version.</summary>
    /// <remarks>
    ///  <para>The first line is the game version itself. A second line is appended only when it is
    ///  a single group of digits: <c>3.16.0.0\nbad</c> gives <c>3.16.0.0</c>, <c>3.16.0.0\n3.19</c>
    ///  gives <c>3.16.0.0</c>, and <c>3.16.0.0\n1</c> gives <c>3.16.0.0.1</c>.</para>
    ///  <para>This says what the game reports, and says nothing about whether a mod was made for
    ///  it -- <see cref="IsMadeFor"/> answers that.</para>
    /// </remarks>
    public static string? FromVersionFile(string text)
    {
        // Dropping every '\r' first makes CRLF files split like LF ones, and trimming lets " 3.16
        // " still count as a version.
        string[] lines = [.. text.Replace("\r", "", System.StringComparison.Ordinal).Split('\n').Select(line => line.Trim())];

        if (lines.Length == 0 || !IsVersion(lines[0]))
        {
            return null;
        }

        return lines.Length > 1 && lines[1].Length > 0 && IsVersion(lines[1]) && !lines[1].Contains('.')
            ? $"{lines[0]}.{lines[1]}"
            : lines[0];
    }

    /// <summary>True when the mod was made for the game that is running.</summary>
    /// <remarks>
    ///  <para>A mod that lists no versions, or a game whose version is unknown, always matches.
    ///  Otherwise a listed version matches the running one exactly or as a prefix of whole groups:
    ///  <c>3.19</c> matches a <c>3.19.0.1</c> game.</para>
    /// </remarks>
    public static bool IsMadeFor(System.Collections.Generic.IReadOnlyList<string> madeFor, string? running)
    {
        // This check comes before any comparison, so an empty list or an unknown running version
        // always matches.
        if (madeFor.Count == 0 || running is null)
        {
            return true;
        }

        return madeFor.Any(version => running == version || running.StartsWith(version + ".", System.StringComparison.Ordinal));
    }

    /// <summary>True when the running game is a build the mod was made for or is listed as working on.</summary>
    /// <remarks>
    ///  <para>The builds in <paramref name="listedAsWorking"/> are added to the made-for list before
    ///  the check in <see cref="IsMadeFor"/>, so an unknown running game always counts as known to
    ///  work. A mod that lists no made-for versions matches every game, whatever is listed.</para>
    /// </remarks>
    public static bool IsKnownToWork(
        System.Collections.Generic.IReadOnlyList<string> madeFor,
        System.Collections.Generic.IReadOnlyList<string> listedAsWorking,
        string? running) =>
        madeFor.Count == 0 || IsMadeFor(madeFor.Concat(listedAsWorking).ToList(), running);
}
