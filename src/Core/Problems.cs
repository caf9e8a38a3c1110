/*
 * Turns logged events into a bounded, deduplicated list of problems and reads method names out of
 * stack frames. Add drops noise, then Split separates message text from "at " lines. A key built
 * from level, source, message and first frame either bumps an existing row or claims a new slot.
 * Frames.Methods turns the kept stack into short Type.Method names stored on each new Problem. The
 * shared _seen counter stamps LastSeen, so All orders rows by order of arrival, not by clock time.
 */
namespace ModManager.Core;

/// <summary>One problem: a level/message bucket with its repeat count.</summary>
public sealed record Problem(ProblemLevel Level, string Source, string Message, IReadOnlyList<string> Stack, IReadOnlyList<string> Methods, int Count, int LastSeen);

/// <summary>A mod the blame pass judged responsible.</summary>
public sealed record ProblemOwner(string Guid, string Name, IReadOnlyList<string> CodeRoots, bool IsLibrary);

/// <summary>One stack method that more than one mod defines.</summary>
public sealed record ClashHint(string Method, IReadOnlyList<string> Guids);

/// <summary>A problem with the clashes its stack touches.</summary>
public sealed record ModProblem(Problem Problem, IReadOnlyList<ClashHint> Clashes);

/// <summary>The running log's own problems, deduped by level+source+text: a per-frame warning is one row with a count, not a thousand rows.</summary>
public sealed class ProblemBook
{
    /// <summary>
    /// Caps: at most 200 distinct kinds, 1500 message characters, and 12 frames per stack.
    /// </summary>
    public const int MaxProblems = 200;
    public const int MaxMessageLength = 1500;
    public const int MaxStackLines = 12;

    /// <summary>
    /// Maps a dedup key to its row in _problems. Rows are only replaced in place or appended, so
    /// stored indices stay valid.
    /// </summary>
    private readonly Dictionary<string, int> _indexByKey = new(StringComparer.Ordinal);
    private readonly List<Problem> _problems = new();
    private int _seen;

    /// <summary>Bumps on every Add and every AddLost so readers can tell the book moved.</summary>
    public int Version { get; private set; }

    /// <summary>Problems that could not be stored: the window of new kinds was full.</summary>
    public int Dropped { get; private set; }

    /// <summary>The problems, most recently seen first.</summary>
    public IReadOnlyList<Problem> All() => _problems.OrderByDescending(problem => problem.LastSeen).ToList();

    /// <summary>The pump saw <paramref name="count"/> more problems than it read: count them as dropped, not silently gone.</summary>
    public void AddLost(int count)
    {
        if (count <= 0) return;
        Dropped += count;
        Version++;
    }

    /// <summary>Folds one logged event in, unless it is a known loader self-warning.</summary>
    public void Add(LoggedEvent logged)
    {
        if (IsNoise(logged)) return;

        (string message, IReadOnlyList<string> stack) = Split(logged.Text);
        // Only the first frame joins the key, so two events with equal text and top frame merge
        // even if deeper frames differ. The stored stack is the one from the first occurrence.
        string key = logged.Level + "\n" + logged.Source + "\n" + message + "\n" + (stack.Count > 0 ? stack[0] : "");

        // _seen and Version move before the cap check, so a dropped new kind still advances both.
        _seen++;
        Version++;
        if (_indexByKey.TryGetValue(key, out int index))
        {
            // Problem is an immutable record, so the row is replaced by a copy with Count raised
            // by one and LastSeen set to the current _seen.
            _problems[index] = _problems[index] with { Count = _problems[index].Count + 1, LastSeen = _seen };
            return;
        }

        // Once 200 kinds exist, repeats of known kinds are still counted, but each unseen kind
        // only raises Dropped.
        if (_problems.Count >= MaxProblems)
        {
            Dropped++;
            return;
        }
        _indexByKey[key] = _problems.Count;
        _problems.Add(new Problem(logged.Level, logged.Source, message, stack, Frames.Methods(stack), 1, _seen));
    }

    /// <summary>The known signature-resolver, Il2CppInterop and HarmonyX self-warnings: no mod can act on them, and one line of a ten-thousand line log can read as a finding.</summary>
    public static bool IsNoise(LoggedEvent logged)
        => logged.Text.StartsWith("Class::Init signatures have been exhausted", StringComparison.Ordinal)
           || logged.Source == "Il2CppInterop" && logged.Level == ProblemLevel.Warning && logged.Text.Contains(" has unsupported parameter ", StringComparison.Ordinal)
           || logged.Source == "HarmonyX" && logged.Text.StartsWith("AccessTools.GetTypesFromAssembly", StringComparison.Ordinal);

    /// <summary>Splits a logged text into its message and its "at " stack lines.</summary>
    public static (string Message, IReadOnlyList<string> Stack) Split(string text)
    {
        // Strips carriage returns, trims each line, and drops blank lines and lines starting with
        // "---".
        List<string> lines = text.Replace("\r", "").Split('\n')
            .Select(line => line.Trim())
            .Where(line => line.Length > 0 && !line.StartsWith("---", StringComparison.Ordinal))
            .ToList();
        // Frames past the twelfth are discarded, while every non-frame line stays in the message
        // in its original order.
        List<string> stack = lines.Where(IsFrame).Take(MaxStackLines).ToList();
        string message = string.Join("\n", lines.Where(line => !IsFrame(line)));
        // A cut message is 1500 characters plus "...", so at most 1503.
        if (message.Length > MaxMessageLength) message = message[..MaxMessageLength] + "...";
        return (message, stack);
    }

    private static bool IsFrame(string line) => line.StartsWith("at ", StringComparison.Ordinal);
}

/// <summary>Reads a stack frame: .NET "at Ns.Type.Method(...)" or a patched "DMD&lt;Ns.Type::Method&gt;".</summary>
public static class Frames
{
    /// <summary>The "Namespace.Type" a frame runs in, or null.</summary>
    public static string? TypeOf(string frame) => Parts(frame)?.Type;

    /// <summary>Short "Type.Method" pairs for the stack's managed frames.</summary>
    public static IReadOnlyList<string> Methods(IEnumerable<string> stack)
        => stack.Select(Parts).OfType<(string Type, string Method)>().Select(parts => ShortType(parts.Type) + "." + parts.Method).Distinct().ToList();

    /// <summary>
    /// Returns null when no type and method can be read, and Methods then skips that frame through
    /// OfType.
    /// </summary>
    private static (string Type, string Method)? Parts(string frame)
    {
        string text = frame.StartsWith("at ", StringComparison.Ordinal) ? frame[3..] : frame;
        int dmd = text.IndexOf("DMD<", StringComparison.Ordinal);
        // For "at DMD<Game.Player::Update>(...)", inner is "Game.Player::Update", which splits at
        // the last "::" into ("Game.Player", "Update").
        if (dmd >= 0)
        {
            int end = text.IndexOf('>', dmd);
            string inner = end < 0 ? "" : text[(dmd + 4)..end];
            int separator = inner.LastIndexOf("::", StringComparison.Ordinal);
            return separator <= 0 ? null : (inner[..separator], inner[(separator + 2)..]);
        }
        // For "at Game.Player.Update (System.Single dt)", body is "Game.Player.Update", which
        // splits at the last dot. A dot at either end of body yields null.
        int paren = text.IndexOf('(');
        string body = (paren < 0 ? text : text[..paren]).TrimEnd();
        int dot = body.LastIndexOf('.');
        return dot <= 0 || dot >= body.Length - 1 ? null : (body[..dot], body[(dot + 1)..]);
    }

    private static string ShortType(string type)
    {
        // "Game.Outer+Inner" gives "Inner", and "Game.List`1" gives "List". Text after a backtick
        // is dropped.
        int tick = type.IndexOf('`');
        string head = tick < 0 ? type : type[..tick];
        return head[(Math.Max(head.LastIndexOf('.'), head.LastIndexOf('+')) + 1)..];
    }
}
