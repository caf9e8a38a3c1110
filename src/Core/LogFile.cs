/*
 * Splits a log into warning and error entries, read line by line until the stop marker. A
 * bracketed header closes the open entry, and Header decides whether a new one starts. Lines
 * without a header join the open entry or are dropped.
 */
namespace ModManager.Core;

/// Warning and error entries of a BepInEx log, such as "[Warning:BepInEx] text" or
/// "[Error:Source] text", with their continuation lines, up to a line holding the stop marker.
public static class LogFile
{
    public static IReadOnlyList<LoggedEvent> Before(string text, string stopAt)
    {
        var events = new List<LoggedEvent>();
        (ProblemLevel Level, string Source, List<string> Lines)? open = null;

        void Close()
        {
            if (open is { } o)
                events.Add(new LoggedEvent(o.Level, o.Source, string.Join("\n", o.Lines)));
            open = null;
        }

        foreach (var raw in text.Replace("\r", "").Split('\n'))
        {
            // Text on the marker line is discarded, but the entry still open is kept.
            if (raw.Contains(stopAt, StringComparison.Ordinal))
            {
                Close();
                return events;
            }

            (ProblemLevel? Level, string Name, string Text) header;
            if (raw.StartsWith("[", StringComparison.Ordinal) && Header(raw) is { } h)
                header = h;
            else if (open is { } o)
            {
                o.Lines.Add(raw);
                continue;
            }
            else
                continue;

            Close();
            // Info, Message and Debug headers still end the previous entry but open none, so their
            // continuation lines are dropped.
            open = header.Level is { } level ? (level, header.Name, new List<string> { header.Text }) : null;
        }

        return null;
    }

    private static (ProblemLevel? Level, string Name, string Text)? Header(string line)
    {
        var colon = line.IndexOf(':');
        var close = line.IndexOf(']');
        // A header needs a colon before the first closing bracket. For "[Error:MyMod] boom" the
        // level is Error, the source MyMod and the text boom, and Fatal is also mapped to Error.
        if (colon < 0 || close < colon)
            return null;

        var level = line.Substring(1, colon - 1).Trim();
        if (level is not ("Warning" or "Error" or "Fatal" or "Info" or "Message" or "Debug"))
            return null;

        return (level is "Warning" ? ProblemLevel.Warning : level is "Error" or "Fatal" ? ProblemLevel.Error : null,
            line.Substring(colon + 1, close - colon - 1).Trim(), line.Substring(close + 1).TrimStart());
    }
}
