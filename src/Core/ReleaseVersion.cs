/*
 * Reads version text into numeric parts and a pre-release suffix split at dots, and orders
 * versions. Numbers are compared first, with missing parts counting as zero. On equal numbers, a
 * version without a suffix comes after one with a suffix, and two suffixes are compared part by
 * part. Parse returns null for text it cannot read, and CompareTo puts any version after null.
 */
namespace ModManager.Core;

/// <summary>
/// A release's version number: up to four numeric parts separated by dots, optionally followed by
/// a pre-release suffix after a dash. Used to tell whether a release of a mod is newer.
/// </summary>
public sealed class ReleaseVersion : IComparable<ReleaseVersion>
{
    /// <summary>How many numeric parts a version may have.</summary>
    const int MaxParts = 4;

    /// <summary>How many digits one numeric part may have, so it always fits an <c>int</c>.</summary>
    const int MaxDigits = 9;

    /// <summary>Its numeric parts, so 1.2.0 is 1, 2, 0.</summary>
    readonly int[] _numbers;

    /// <summary>Its pre-release suffix split at dots; empty when it has none.</summary>
    readonly string[] _prerelease;

    ReleaseVersion(int[] numbers, string[] prerelease)
    {
        _numbers = numbers;
        _prerelease = prerelease;
    }

    /// <summary>
    /// A version read from a tag or file name, starting at its first digit: <c>v1.2.3</c> is 1.2.3,
    /// and <c>mod-1.2.3-beta1</c> is 1.2.3 with suffix beta1. Null when the text has no digit, or
    /// when the version has too many parts, a part that is not a number, or an empty suffix part.
    /// </summary>
    public static ReleaseVersion Parse(string text)
    {
        var begins = text.IndexOfAny("0123456789".ToCharArray());
        if (begins < 0)
        {
            return null;
        }
        // Everything before the first digit is dropped, so v1.2 starts at 1.2.
        var numeral = text[begins..].Trim();

        // Build metadata after a plus sign is ignored.
        var build = numeral.IndexOf('+');
        if (build >= 0)
        {
            numeral = numeral[..build];
        }

        // What follows the first dash is the pre-release suffix.
        var dash = numeral.IndexOf('-');
        // Only the first dash splits, so in 1.0-rc-2 the suffix is rc-2.
        var numbers = dash < 0 ? numeral : numeral[..dash];
        var suffix = dash < 0 ? "" : numeral[(dash + 1)..];

        // An empty part, as in 1..2, fails IsNumber, so the version is refused.
        var parts = numbers.Split('.');
        if (parts.Length > MaxParts || !parts.All(IsNumber))
        {
            return null;
        }
        // A dash followed by nothing, or a suffix with an empty part such as beta..1, gives null.
        if (dash >= 0 && (suffix.Length == 0 || suffix.Split('.').Any(part => part.Length == 0)))
        {
            return null;
        }
        // IsNumber allows at most nine digits, so int.Parse here cannot overflow.
        return new ReleaseVersion(
            parts.Select(int.Parse).ToArray(), suffix.Length == 0 ? Array.Empty<string>() : suffix.Split('.'));
    }

    /// <summary>
    /// Negative, zero, or positive, as this version is before, equal to, or after
    /// <paramref name="other"/>, comparing part by part; a missing part counts as 0, so 2.0 equals
    /// 2.0.0.
    /// </summary>
    public int CompareTo(ReleaseVersion other)
    {
        if (other == null)
        {
            // Any version sorts after null.
            return 1;
        }
        // The loop runs over the longer list, and NumberAt pads with zeros. Comparing 1.2 with
        // 1.2.1 reaches part 2, where 0 against 1 gives -1.
        for (var part = 0; part < Math.Max(_numbers.Length, other._numbers.Length); part++)
        {
            var order = NumberAt(part).CompareTo(other.NumberAt(part));
            if (order != 0)
            {
                return order;
            }
        }
        // A version without a pre-release suffix comes after one with it.
        if (_prerelease.Length == 0 || other._prerelease.Length == 0)
        {
            // The comparison is reversed on purpose: when this has no suffix (0) and the other has
            // two parts, 2.CompareTo(0) is 1, so this sorts after. When neither has a suffix the
            // result is 0.
            return other._prerelease.Length.CompareTo(_prerelease.Length);
        }
        // Math.Sign brings the result to -1, 0 or 1.
        return Math.Sign(ComparePrerelease(_prerelease, other._prerelease));
    }

    int NumberAt(int index) => index < _numbers.Length ? _numbers[index] : 0;

    /// <summary>
    /// Whether a part is a number: only digits, and at most <see cref="MaxDigits"/> of them.
    /// </summary>
    static bool IsNumber(string part) => part.Length is > 0 and <= MaxDigits && part.All(c => c is >= '0' and <= '9');

    /// <summary>
    /// Compares two pre-release suffixes part by part: numbers numerically, a number before text,
    /// text ordinally; when all shared parts are equal, the shorter suffix comes first.
    /// </summary>
    static int ComparePrerelease(string[] mine, string[] theirs)
    {
        for (var step = 0; step < Math.Min(mine.Length, theirs.Length); step++)
        {
            // For example, beta.2 against beta.10 compares 2 with 10 numerically, and 1 against
            // alpha gives -1.
            var order = (IsNumber(mine[step]), IsNumber(theirs[step])) switch
            {
                (true, true) => int.Parse(mine[step]).CompareTo(int.Parse(theirs[step])),
                (true, false) => -1,
                (false, true) => 1,
                _ => string.CompareOrdinal(mine[step], theirs[step]),
            };
            if (order != 0)
            {
                return order;
            }
        }
        // When all shared parts are equal, beta against beta.1 gives -1.
        return mine.Length.CompareTo(theirs.Length);
    }
}
