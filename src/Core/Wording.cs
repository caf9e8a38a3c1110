/*
 * Prepares text for display. SplitDescription sorts a description's lines into an English side and
 * a Chinese side by whether a line contains Chinese characters. LabelFromKey makes a readable
 * label from a setting key by splitting it into words at separators and at changes of case or
 * digits.
 */
namespace ModManager.Core;

/// <summary>
/// A setting's description in English and in Chinese.
/// </summary>
public sealed record Description(string English, string Chinese);

public static class Wording
{
    /// <summary>
    /// Splits a description into its English lines and its Chinese lines; each side
    /// falls back to the other when it is empty.
    /// </summary>
    public static Description SplitDescription(string text)
    {
        // Carriage returns are removed and blank lines dropped before sorting, so Windows line
        // endings and spacing lines leave no gaps.
        var lines = text.Replace("\r", "").Split('\n')
                        .Select(line => line.Trim()).Where(line => line.Length > 0).ToArray();
        // A line with even one Chinese character goes to the Chinese side, so mixed lines never
        // appear in English. "Speed\n速度" splits into "Speed" and "速度", while "Speed" alone fills
        // both sides.
        var english = string.Join("\n", lines.Where(line => !HasChinese(line)));
        var chinese = string.Join("\n", lines.Where(HasChinese));
        return new Description(
            english.Length > 0 ? english : chinese,
            chinese.Length > 0 ? chinese : english);
    }

    /// <summary>
    /// The fallback label for a key with words in its own spelling: first word kept as
    /// written, then the rest in lower case, except words already all capitals.
    /// </summary>
    public static string LabelFromKey(string key)
    {
        var words = SplitWords(key);
        // A key made only of separators, or an empty key, has no words and comes back unchanged.
        if (words.Length == 0) return key;
        var label = new System.Text.StringBuilder(words[0]);
        foreach (var word in words.Skip(1))
            label.Append(' ').Append(IsAcronym(word) ? word : word.ToLowerInvariant());
        return label.ToString();
    }

    private static bool HasChinese(string line)
        => line.Any(c => c is >= '一' and <= '鿿' or >= '　' and <= '〿' or >= '＀' and <= '￯');

    /// <summary>
    /// Only letters must be upper case, so "HP2" counts as capitals. Single characters never do, so
    /// "A" becomes "a".
    /// </summary>
    private static bool IsAcronym(string word)
        => word.Length > 1 && word.All(c => !char.IsLetter(c) || char.IsUpper(c));

    /// <summary>Splits a key at blanks, dashes, dots, underscores and word boundaries.</summary>
    private static string[] SplitWords(string key)
    {
        var output = new System.Text.StringBuilder();
        for (int i = 0; i < key.Length; i++)
        {
            char c = key[i];
            if (c is ' ' or '-' or '.' or '_') { output.Append(' '); continue; }
            if (i > 0 && StartsWord(key, i)) output.Append(' ');
            output.Append(c);
        }
        return output.ToString().Split(' ', StringSplitOptions.RemoveEmptyEntries);
    }

    /// <summary>Whether <c>key[i]</c> opens a new word: a change of case or between letters and digits.</summary>
    private static bool StartsWord(string key, int i)
    {
        char before = key[i - 1];
        char c = key[i];
        bool afterIsLower = i + 1 < key.Length && char.IsLower(key[i + 1]);
        if (char.IsUpper(c) && char.IsLower(before)) return true;
        // A capital after a capital only opens a word when the next character is lower case. This
        // splits "HPBonus" before "B" while keeping "HP" together.
        if (char.IsUpper(c) && char.IsUpper(before) && afterIsLower) return true;
        // This splits at a change between digit and non-digit, e.g. "slot2Count" becomes "slot 2
        // Count". It only does so when the character before is a letter or digit.
        return char.IsDigit(c) != char.IsDigit(before) && char.IsLetterOrDigit(before);
    }
}
