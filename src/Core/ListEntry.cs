/*
 * Turns the player's pipe-separated list into ListEntry rows, keeping the first row of each id and
 * filling an empty name from the other language or from the id.
 */
using System;
using System.Linq;

namespace ModManager.Core;

/// One row of the player's own list: an id, its name in both languages, an optional icon,
/// and an optional group, note, and text to show for a mod that isn't installed.
public sealed record ListEntry(string Id, Description Name, string? Icon,
                               Description? Group, Description? Note, Description? Have = null);

/// Reading the list file: one entry per line, columns separated by '|'.
public static class ListEntries
{
    /// A row with one column is still a row: its Id stands in for its name.
    public static System.Collections.Generic.IReadOnlyList<ListEntry> Parse(string text)
    {
        var rows = new System.Collections.Generic.List<ListEntry>();
        // Case-insensitive, so a later 'Foo' after 'foo' counts as a repeat and only the first
        // line is kept.
        var seen = new System.Collections.Generic.HashSet<string>(StringComparer.OrdinalIgnoreCase);

        // Null text parses as no rows; splitting on '\n' and trimming '\r' below accepts both line
        // endings.
        foreach (var line in (text ?? "").Split('\n'))
        {
            // Every column is trimmed, so ' a | b ' gives id 'a' and English name 'b'. A blank
            // line yields one empty part, which the id check skips.
            var parts = line.TrimEnd('\r').Split('|').Select(part => part.Trim()).ToArray();
            var id = parts[0];

            // Skipped: a blank id, one holding a comma, a colon or whitespace, and a repeat.
            if (id.Length == 0 || id.IndexOfAny(Unwritable) >= 0 || !seen.Add(id)) continue;

            var name = Words(Part(parts, 1), Part(parts, 2))
                       ?? new Description(id, id); // Id in place of a name, on every language
            var icon = Part(parts, 3);

            // Columns four to nine pair up as English and Chinese for group, note and Have, and an
            // empty icon becomes null.
            rows.Add(new ListEntry(id, name, icon.Length > 0 ? icon : null,
                                    Words(Part(parts, 4), Part(parts, 5)),
                                    Words(Part(parts, 6), Part(parts, 7)),
                                    Words(Part(parts, 8), Part(parts, 9))));
        }

        return rows;
    }

    private static string Part(string[] parts, int index) =>
        index >= parts.Length ? "" : parts[index];

    /// An English and a Chinese text, each standing in for the other when it is missing.
    private static Description? Words(string english, string chinese)
    {
        if (english.Length == 0 && chinese.Length == 0) return null;

        // For example, ('', 'b') gives Description('b', 'b').
        return new Description(english.Length > 0 ? english : chinese,
                               chinese.Length > 0 ? chinese : english);
    }

    private static readonly char[] Unwritable = { ',', ':', ' ', '\t' };
}

public static class MenuHotkey
{
    /// "None" is Unity's name for no key; it reads as empty.
    public static string Name(string keyName) => keyName == "None" ? "" : keyName;
}
