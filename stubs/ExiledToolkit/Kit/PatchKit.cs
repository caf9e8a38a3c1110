// Small working replacement for the ExiledToolkit sibling plug-in: patches a game method with a
// mod's own static methods through Harmony and logs how it went.
using System.Reflection;
using HarmonyLib;

namespace ExiledToolkit.Kit;

public sealed class PatchKit
{
    private const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance;
    private readonly Harmony _harmony;
    private readonly Action<string> _log;

    public PatchKit(Harmony harmony, Action<string> log) => (_harmony, _log) = (harmony, log);

    /// <summary>Patches target.method (with these argument types) with owner's named static methods; false, logged with failed, if it can't.</summary>
    public bool Patch(Type owner, Type target, string method, Type[] args, int priority,
        string? prefix, string? postfix, string? finalizer, string done, string failed)
    {
        try
        {
            var original = target.GetMethod(method, Any, null, args, null) ?? throw new MissingMethodException(target.Name, method);
            HarmonyMethod? Of(string? name) => name == null ? null
                : new HarmonyMethod(owner.GetMethod(name, Any) ?? throw new MissingMethodException(owner.Name, name)) { priority = priority };
            _harmony.Patch(original, prefix: Of(prefix), postfix: Of(postfix), finalizer: Of(finalizer));
            _log(done);
            return true;
        }
        catch (Exception ex)
        {
            _log($"{failed}: {ex.Message}");
            return false;
        }
    }
}
