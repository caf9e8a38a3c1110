// Stand-in for HarmonyX (HarmonyLib as BepInEx ships it): Harmony instances record their patches in
// one global patch record, read back through GetAllPatchedMethods/GetPatchInfo, and patches are
// ordered by priority as Harmony orders them. No machine code is rewritten: a stand-in game method
// that can be patched runs through PatchedCall, which calls its prefixes, body, postfixes and
// finalizers as a detour would.
using System.Collections.ObjectModel;
using System.Reflection;

namespace HarmonyLib;

public static class Priority
{
    public const int Last = 0, VeryLow = 100, Low = 200, LowerThanNormal = 300, Normal = 400,
        HigherThanNormal = 500, High = 600, VeryHigh = 700, First = 800;
}

public class HarmonyMethod
{
    public HarmonyMethod(MethodInfo method) => this.method = method;
    public MethodInfo method;
    public int priority = -1;
    public string[]? before;
    public string[]? after;
}

public class Patch
{
    public Patch(MethodInfo patch, int index, string owner, int priority, string[]? before, string[]? after)
        => (PatchMethod, this.index, this.owner, this.priority, this.before, this.after) = (patch, index, owner, priority, before ?? [], after ?? []);
    public readonly int index;
    public readonly string owner;
    public readonly int priority;
    public readonly string[] before;
    public readonly string[] after;
    public MethodInfo PatchMethod { get; }
}

public class Patches
{
    internal readonly List<Patch> prefixes = new(), postfixes = new(), transpilers = new(), finalizers = new(), ilmanipulators = new();
    public ReadOnlyCollection<Patch> Prefixes => prefixes.AsReadOnly();
    public ReadOnlyCollection<Patch> Postfixes => postfixes.AsReadOnly();
    public ReadOnlyCollection<Patch> Transpilers => transpilers.AsReadOnly();
    public ReadOnlyCollection<Patch> Finalizers => finalizers.AsReadOnly();
    public ReadOnlyCollection<Patch> ILManipulators => ilmanipulators.AsReadOnly();
    public ReadOnlyCollection<string> Owners => prefixes.Concat(postfixes).Concat(transpilers).Concat(finalizers).Concat(ilmanipulators)
        .Select(patch => patch.owner).Distinct().ToList().AsReadOnly();
}

public class Harmony
{
    internal static readonly Dictionary<MethodBase, Patches> Record = new();

    public Harmony(string id) => Id = id;
    public string Id { get; }

    public MethodInfo? Patch(MethodBase original, HarmonyMethod? prefix = null, HarmonyMethod? postfix = null,
        HarmonyMethod? transpiler = null, HarmonyMethod? finalizer = null, HarmonyMethod? ilmanipulator = null)
    {
        lock (Record)
        {
            if (!Record.TryGetValue(original, out var info)) Record[original] = info = new Patches();
            void Add(List<Patch> list, HarmonyMethod? method)
            {
                if (method == null) return;
                list.Add(new Patch(method.method, list.Count, Id, method.priority < 0 ? HarmonyLib.Priority.Normal : method.priority, method.before, method.after));
            }
            Add(info.prefixes, prefix);
            Add(info.postfixes, postfix);
            // Transpilers and IL manipulators are only recorded; PatchedCall never applies them,
            // unlike Harmony, which rewrites the method body with them.
            Add(info.transpilers, transpiler);
            Add(info.finalizers, finalizer);
            Add(info.ilmanipulators, ilmanipulator);
        }
        // Gives back the original itself, while Harmony returns the replacement method it builds.
        return original as MethodInfo;
    }

    /// <summary>Takes the patches of one owner off again, or every patch for no owner.</summary>
    public void UnpatchAll(string? harmonyID = null)
    {
        lock (Record)
            foreach (var info in Record.Values)
                foreach (var list in new[] { info.prefixes, info.postfixes, info.transpilers, info.finalizers, info.ilmanipulators })
                    list.RemoveAll(patch => harmonyID == null || patch.owner == harmonyID);
    }

    public static IEnumerable<MethodBase> GetAllPatchedMethods()
    {
        lock (Record) return Record.Where(pair => pair.Value.Owners.Count > 0).Select(pair => pair.Key).ToList();
    }

    public static Patches? GetPatchInfo(MethodBase method)
    {
        lock (Record) return Record.TryGetValue(method, out var info) ? info : null;
    }
}

public static class PatchProcessor
{
    /// <summary>Higher priority first, then the order they were added in; before/after names move a patch ahead of or behind another owner's.</summary>
    public static List<MethodInfo> GetSortedPatchMethods(MethodBase original, Patch[] patches)
    {
        var sorted = patches.OrderByDescending(patch => patch.priority).ThenBy(patch => patch.index).ToList();
        for (var moved = true; moved;)
        {
            moved = false;
            for (var i = 0; i < sorted.Count && !moved; i++)
                for (var j = i + 1; j < sorted.Count && !moved; j++)
                    if (sorted[j].before.Contains(sorted[i].owner) || sorted[i].after.Contains(sorted[j].owner))
                    {
                        var patch = sorted[j];
                        sorted.RemoveAt(j);
                        sorted.Insert(i, patch);
                        moved = true;
                    }
        }
        return sorted.Select(patch => patch.PatchMethod).ToList();
    }
}

/// <summary>What a detour does around a patched stand-in method: prefixes (a false return skips the body), the body, postfixes, finalizers.</summary>
public static class PatchedCall
{
    public static void Run(MethodBase original, object? instance, object?[] args, Action body)
    {
        var info = Harmony.GetPatchInfo(original);
        if (info == null) { body(); return; }
        var run = true;
        foreach (var prefix in PatchProcessor.GetSortedPatchMethods(original, info.prefixes.ToArray()))
            if (Invoke(prefix, original, instance, args, run) is false) run = false;
        Exception? thrown = null;
        try
        {
            if (run) body();
            foreach (var postfix in PatchProcessor.GetSortedPatchMethods(original, info.postfixes.ToArray()))
                Invoke(postfix, original, instance, args, run);
        }
        catch (Exception error) { thrown = error; }
        foreach (var finalizer in PatchProcessor.GetSortedPatchMethods(original, info.finalizers.ToArray()))
            Invoke(finalizer, original, instance, args, run);
        // A finalizer's return value is ignored and a caught exception is always rethrown, while
        // in Harmony a finalizer returning an exception, or null, replaces or suppresses it.
        if (thrown != null) throw thrown;
    }

    private static object? Invoke(MethodInfo patch, MethodBase original, object? instance, object?[] args, bool run)
    {
        // Only __instance, __runOriginal, __originalMethod and arguments matched by name are
        // filled; __result, __state, __exception and other parameters get null, and changes to ref
        // arguments are not copied back, unlike in Harmony.
        var names = original.GetParameters();
        var values = patch.GetParameters().Select(parameter => parameter.Name switch
        {
            "__instance" => instance,
            "__runOriginal" => run,
            "__originalMethod" => original,
            _ => names.FirstOrDefault(each => each.Name == parameter.Name) is { } named ? args[named.Position] : null,
        }).ToArray();
        return patch.Invoke(null, values);
    }
}
