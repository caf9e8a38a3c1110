/*
 * Turns mod names into distinctive lowercase words and scores how many of them a name shares with
 * any wanted name. NeedManifests uses that score to read the manifests of likelier mods first. The
 * word pattern splits "BetterHUDMod2" into Better, HUD, Mod and 2; lowercasing and dropping filler
 * leaves better, hud and 2.
 */
using System.Text.RegularExpressions;

namespace ModManager.Core;

/// <summary>How alike two mods' names are, for deciding which to ask next when asking costs a read.</summary>
public static class NameWords
{
    /// <summary>Words that carry nothing about which mod a name is for.</summary>
    private static readonly HashSet<string> Filler = new(StringComparer.Ordinal)
    {
        "mod",
        "mods",
        "survival",
        "log",
        "sl",
        "the",
        "a",
        "an",
        "and",
        "of",
        "for",
        "plugin",
        "com",
        "dll",
    };

    /// <summary>Splits a name into words at case changes and digits.</summary>
    private static readonly Regex Word = new(@"[A-Z]+(?![a-z])|[A-Z]?[a-z]+|[0-9]+", RegexOptions.CultureInvariant);

    /// <summary>The distinctive words of a mod's name, lowercased.</summary>
    public static IReadOnlyList<string> Of(string name) =>
        Word.Matches(name).Select(match => match.Value.ToLowerInvariant()).Where(word => !Filler.Contains(word)).Distinct().ToList();

    /// <summary>The most words a name shares with any of the wanted names.</summary>
    /// <remarks>
    /// With no word shared, one name's words run together containing the other's still counts as
    /// one word, as long as both run to at least four letters.
    /// </remarks>
    public static int Likeness(IReadOnlyList<string> name, IReadOnlyList<IReadOnlyList<string>> wanted)
    {
        // A name with no distinctive words scores 0 whatever the wanted names are.
        if (name.Count is 0)
        {
            return 0;
        }

        // For [better, hud] against a wanted name [betterhud], no word is shared, but "betterhud"
        // contains "betterhud", so the score becomes 1.
        var joined = string.Concat(name);

        var best = 0;
        foreach (var other in wanted)
        {
            // Intersect counts each common word once.
            var shared = name.Intersect(other).Count();
            var otherJoined = string.Concat(other);
            if (shared is 0 && Math.Min(joined.Length, otherJoined.Length) >= 4
                && (joined.Contains(otherJoined) || otherJoined.Contains(joined)))
            {
                shared = 1;
            }

            // The best score over all wanted names is kept; with no wanted names the result stays
            // 0.
            best = Math.Max(best, shared);
        }

        return best;
    }
}
