/*
 * Builds the list of patched game methods from Harmony's global patch record. Patched walks every
 * patched method, and UsesOf turns each prefix, postfix, finalizer, transpiler and IL manipulator
 * owned by a known mod into PatchUse entries. Named then gives each method a display name. A
 * patch's effects are read only from its signature: a by-ref __result, by-ref game arguments, a
 * bool return or __runOriginal. Ownership is checked before naming, so patches from unknown
 * sources drop out early.
 */
using HarmonyLib;
using ModManager.Core;
using System.Reflection;

namespace ModManager.Adapters;

/// The patches on game methods, read from Harmony's own record: which methods mods changed, and
/// whether, by the parameters of each patch, one changes results, hands back different
/// arguments, or can stop the rest from running.
internal static class HarmonyPatches
{
    public static IReadOnlyList<PatchedMethod> Patched(
        IReadOnlyDictionary<Assembly, string> pluginOf, IReadOnlyCollection<string> guids,
        Action<string> report)
    {
        // Declared before the try, so methods already collected are still named and returned if a
        // later step throws; one failure ends the whole walk rather than skipping just that
        // method.
        var found = new List<(MethodBase Method, List<PatchUse> Uses)>();
        try
        {
            // ToList takes a snapshot of Harmony's patched methods before the loop reads each
            // one's patch info.
            foreach (MethodBase method in Harmony.GetAllPatchedMethods().ToList())
            {
                Patches? info = Harmony.GetPatchInfo(method);
                if (info == null)
                    continue;
                List<PatchUse> uses = UsesOf(method, info, patch => OwnerOf(patch, pluginOf, guids));
                // A method whose patches all lack a known owner is left out entirely.
                if (uses.Count > 0)
                    found.Add((method, uses));
            }
        }
        catch (Exception error)
        {
            report("could not read which game methods mods patch: " + error.Message);
        }
        return Named(found);
    }

    /// The mods' patches on one method, one entry for each effect a patch has. Patches that no
    /// known mod owns are left out. The order each patch runs in is from Harmony's own
    /// calculation of it; where that calculation fails, the order the record lists them in is used.
    private static List<PatchUse> UsesOf(MethodBase method, Patches info, Func<Patch, string?> ownerOf)
    {
        var uses = new List<PatchUse>();
        // One counter runs across prefixes, then postfixes and finalizers, then transpilers, and
        // it also goes up for unowned patches, so the order values keep each patch's running
        // position and show gaps where another source's patch sits.
        int order = 0;
        void Add(Patch patch, IEnumerable<PatchEffect> effects)
        {
            int at = order++;
            if (ownerOf(patch) is not { } guid || patch.PatchMethod is not { } method)
                return;
            // Any parameter named __runOriginal counts here, whether taken by value or by ref.
            bool checksSkip = method.GetParameters().Any(parameter => parameter.Name == "__runOriginal");
            // A patch with two effects gives two entries that share one order: a prefix returning
            // bool with a ref __result gives SetsResult and CanSkip at the same position.
            uses.AddRange(effects.Select(effect => new PatchUse(guid, effect, at, checksSkip)));
        }
        foreach (Patch patch in Sorted(method, info.Prefixes))
            Add(patch, PrefixEffects(patch.PatchMethod));
        foreach (Patch patch in Sorted(method, info.Postfixes).Concat(Sorted(method, info.Finalizers)))
            Add(patch, AfterEffects(patch.PatchMethod));
        // Transpilers and IL manipulators keep the record's order without sorting and always count
        // as rewriting the method.
        foreach (Patch patch in info.Transpilers.Concat(info.ILManipulators))
            Add(patch, new[] { PatchEffect.Rewrites });
        return uses;
    }

    private static IReadOnlyList<Patch> Sorted(MethodBase method, IReadOnlyCollection<Patch> patches)
    {
        try
        {
            List<MethodInfo> sorted = PatchProcessor.GetSortedPatchMethods(method, patches.ToArray());
            // A patch method missing from the sorted list gets index -1 and moves to the front;
            // OrderBy is stable, so ties keep the record's order.
            return patches.OrderBy(patch => sorted.IndexOf(patch.PatchMethod)).ToList();
        }
        catch (Exception) { return patches.ToList(); }
    }

    private static IEnumerable<PatchEffect> PrefixEffects(MethodInfo? prefix)
    {
        var effects = ChangeEffects(prefix).ToList();
        // A bool return lets a prefix stop the original from running, and a by-ref __runOriginal
        // can do the same.
        if (prefix != null && (prefix.ReturnType == typeof(bool) || TakesByRef(prefix, "__runOriginal")))
            effects.Add(PatchEffect.CanSkip);
        // A prefix with no detected effect still shows as RunsBefore, so every owned prefix yields
        // at least one entry.
        return effects.Count > 0 ? effects : new[] { PatchEffect.RunsBefore };
    }

    private static IEnumerable<PatchEffect> AfterEffects(MethodInfo? patch)
    {
        var effects = ChangeEffects(patch).ToList();
        return effects.Count > 0 ? effects : new[] { PatchEffect.RunsAfter };
    }

    /// What a patch's parameters do to what the game continues with.
    private static IEnumerable<PatchEffect> ChangeEffects(MethodInfo? patch)
    {
        if (patch == null) yield break;
        if (TakesByRef(patch, "__result")) yield return PatchEffect.SetsResult;
        // By the rule in IsGameArgumentByRef, ref int __1 and ref string text count as changed
        // arguments, while ref bool __runOriginal and ref object __instance do not.
        if (patch.GetParameters().Any(IsGameArgumentByRef)) yield return PatchEffect.ChangesArgs;
    }

    private static bool TakesByRef(MethodInfo patch, string name) =>
        patch.GetParameters().Any(parameter => parameter.Name == name && parameter.ParameterType.IsByRef);

    /// A patch receives the method's arguments by their own names or by their index (__0, __1,
    /// ...). Taking one of those by ref is the mod changing the game's arguments; Harmony's other
    /// names starting with __ (__instance, __result, __state, __runOriginal, ...) are not.
    private static bool IsGameArgumentByRef(ParameterInfo parameter) =>
        parameter.ParameterType.IsByRef && parameter.Name is { } name &&
        (!name.StartsWith("__", StringComparison.Ordinal) || (name.Length > 2 && name.Skip(2).All(char.IsDigit)));

    private static IReadOnlyList<PatchedMethod> Named(
        IReadOnlyList<(MethodBase Method, List<PatchUse> Uses)> found)
    {
        // Short names shared by more than one patched method get their parameter types appended.
        // Player.Move(Vector3) and Player.Move(Vector3, Single) stay apart, while a lone
        // Player.Jump keeps the short form. Same-named types from different namespaces also get
        // parameter lists.
        HashSet<string> overloaded = found.GroupBy(pair => ShortName(pair.Method))
            .Where(group => group.Count() > 1).Select(group => group.Key).ToHashSet();
        return found.Select(pair => new PatchedMethod(
            overloaded.Contains(ShortName(pair.Method))
                ? ShortName(pair.Method) + "(" + ParameterList(pair.Method) + ")"
                : ShortName(pair.Method),
            pair.Uses)).ToList();
    }

    private static string ShortName(MethodBase method) =>
        (method.DeclaringType?.Name ?? "?") + "." + method.Name;

    private static string ParameterList(MethodBase method) => string.Join(", ",
        method.GetParameters().Select(parameter =>
        {
            string name = parameter.ParameterType.Name;
            int generic = name.IndexOf('`');
            // The arity suffix is cut, so List`1 shows as List; the type arguments themselves are
            // not shown.
            return generic > 0 ? name[..generic] : parameter.ParameterType.Name;
        }));

    private static string? OwnerOf(
        Patch patch, IReadOnlyDictionary<Assembly, string> pluginOf, IReadOnlyCollection<string> guids)
    {
        // The plugin assembly map is tried first, and Harmony's owner id is accepted only when it
        // is one of the known GUIDs.
        if (patch.PatchMethod?.DeclaringType?.Assembly is { } assembly && pluginOf.TryGetValue(assembly, out string? guid))
            return guid;
        return guids.Contains(patch.owner) ? patch.owner : null;
    }
}
