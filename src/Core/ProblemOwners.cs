/*
 * Sorts logged problems into per-mod lists. Assign asks OwnerOf for one owner, tried by log
 * source, then stack frames, then message text, each matched against a mod's code roots with
 * shared runtime and library namespaces removed. With no owner, the mods whose patch overlaps
 * touch one of the problem's methods become suspects. ClashesOf and PatchersOf build hints telling
 * which methods those mods share.
 */
namespace ModManager.Core;

public static class ProblemOwners
{
    public static (IReadOnlyDictionary<string, IReadOnlyList<ModProblem>> ByGuid, IReadOnlyList<ModProblem> Unowned)
        Assign(IEnumerable<Problem> problems, IReadOnlyList<ProblemOwner> owners, IReadOnlyDictionary<string, IReadOnlyList<PatchOverlap>> overlaps)
    {
        var byGuid = new Dictionary<string, List<ModProblem>>(StringComparer.Ordinal);
        var unowned = new List<ModProblem>();

        foreach (var problem in problems)
        {
            var owner = OwnerOf(problem, owners);
            // Suspects are sought only when no owner was found, and a mod counts if any method in
            // its overlap list is one the problem names.
            var patchers = owner is not null ? Array.Empty<string>()
                : overlaps.Where(pair => ClashesOf(problem, pair.Value).Count > 0).Select(pair => pair.Key).ToArray();
            // A game exception with one or more patchers is blamed on none of them. It stays
            // unowned with one hint per method listing every patcher: mods B and A both patching
            // Foo give the hint Foo with A, B.
            if (owner is null && patchers.Length > 0 && IsThrownByGame(problem))
            {
                unowned.Add(new ModProblem(problem, PatchersOf(problem, patchers, overlaps)));
                continue;
            }

            // Otherwise the problem is filed under its owner alone, or copied under every suspect;
            // with neither it goes unowned without hints.
            var guids = owner is not null ? new[] { owner } : patchers;
            if (guids.Length is 0)
                unowned.Add(new ModProblem(problem, Array.Empty<ClashHint>()));
            foreach (var guid in guids)
            {
                // Hints come from this mod's own overlap list, so each entry shows only clashes
                // this mod takes part in.
                var clashes = overlaps.TryGetValue(guid, out var list) ? ClashesOf(problem, list) : Array.Empty<ClashHint>();
                if (!byGuid.TryGetValue(guid, out var mine))
                    byGuid[guid] = mine = new List<ModProblem>();
                mine.Add(new ModProblem(problem, clashes));
            }
        }

        return (byGuid.ToDictionary(pair => pair.Key, pair => (IReadOnlyList<ModProblem>)pair.Value), unowned);
    }

    /// The mod a problem belongs to: the one its log source names, else the mod whose code shows
    /// in the stack (a non-library one first), else one whose namespace the message names.
    public static string? OwnerOf(Problem problem, IReadOnlyList<ProblemOwner> owners)
    {
        var named = owners.FirstOrDefault(owner => string.Equals(owner.Name, problem.Source, StringComparison.OrdinalIgnoreCase)
                                                   || string.Equals(owner.Guid, problem.Source, StringComparison.OrdinalIgnoreCase));
        if (named is not null)
            return named.Guid;

        // Frames keep stack order, and a root matches only at a whole namespace boundary: root
        // FooMod claims FooMod.Patches.X but not FooModExtra.X.
        var frames = problem.Stack
            .Select(Frames.TypeOf)
            .OfType<string>()
            .Select(type => owners.FirstOrDefault(owner => Roots(owner).Any(root => type.StartsWith(root + ".", StringComparison.Ordinal))))
            .OfType<ProblemOwner>()
            .ToList();

        // A library mod found higher in the stack yields to a non-library mod lower down, and is
        // chosen only when no other matches.
        var frame = frames.FirstOrDefault(owner => !owner.IsLibrary) ?? frames.FirstOrDefault();
        if (frame is not null)
            return frame.Guid;

        // As a last resort, the first owner in list order is taken whose root, followed by a dot,
        // appears as a name in the message.
        return owners.FirstOrDefault(owner => Roots(owner).Any(root => Names(problem.Message, root + ".")))?.Guid;
    }

    /// Namespaces of the runtime, the loader, the game and common libraries, which name no mod.
    private static readonly HashSet<string> SharedRoots = new(StringComparer.OrdinalIgnoreCase)
    {
        "System", "Microsoft", "Mono", "MonoMod", "HarmonyLib", "BepInEx", "Il2CppInterop",
        "Il2Cpp", "Il2CppSystem", "UnityEngine", "Unity", "GameCore", "Cysharp",
    };

    /// An exception raised in the game's own code and passed on through the interop layer.
    public static bool IsThrownByGame(Problem problem) =>
        problem.Stack.Any(frame => frame.StartsWith("at Il2CppInterop.Runtime.Il2CppException.RaiseExceptionIfNecessary", StringComparison.Ordinal));

    /// For each of the problem's patched methods, the given mods that patch it, in ordinal order.
    private static IReadOnlyList<ClashHint> PatchersOf(Problem problem, IReadOnlyList<string> patchers,
        IReadOnlyDictionary<string, IReadOnlyList<PatchOverlap>> overlaps) =>
        patchers.SelectMany(guid => ClashesOf(problem, overlaps[guid]).Select(clash => (Method: clash.Method, Guid: guid)))
            .GroupBy(pair => pair.Method)
            .Select(group => new ClashHint(group.Key, group.Select(pair => pair.Guid).Distinct().OrderBy(guid => guid, StringComparer.Ordinal).ToList()))
            .ToList();

    /// <summary>
    /// Empty and shared roots are dropped, so a mod declaring UnityEngine cannot claim every stack.
    /// </summary>
    private static IEnumerable<string> Roots(ProblemOwner owner) =>
        owner.CodeRoots.Where(root => root.Length > 0 && !SharedRoots.Contains(root));

    /// Whether the text holds the prefix at the start of a name rather than inside a longer one.
    private static bool Names(string text, string prefix)
    {
        // Each hit is tested and the search resumes one character later. With prefix Foo., the
        // text MyFoo.Bar fails on the y, but x Foo.Bar passes on the space.
        for (var found = text.IndexOf(prefix, StringComparison.Ordinal); found >= 0; found = text.IndexOf(prefix, found + 1, StringComparison.Ordinal))
            if (found == 0 || (!char.IsLetterOrDigit(text[found - 1]) && text[found - 1] is not ('.' or '_')))
                return true;

        return false;
    }

    /// The problem's methods that the overlaps list, each with the mods that patch it.
    private static IReadOnlyList<ClashHint> ClashesOf(Problem problem, IReadOnlyList<PatchOverlap> overlaps) =>
        overlaps.SelectMany(overlap => overlap.Methods.Where(method => problem.Methods.Contains(method.Name)).Select(method => (method.Name, overlap.Guid)))
            .GroupBy(pair => pair.Name)
            .Select(group => new ClashHint(group.Key, group.Select(pair => pair.Guid).Distinct().ToList()))
            .ToList();
}
