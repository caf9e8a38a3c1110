/*
 * Finds the save-backup method by reflection and limits how often it is asked. Find turns a loaded
 * assembly into a callable delegate or null. TakeTurn, kept per instance, decides whether to call
 * now and records the time whenever it says yes.
 */
using System.Reflection;

namespace ModManager.Core;

/// <summary>
/// Asks the Save Backups mod, when it is loaded, to back up the saves before mod files are
/// replaced. The mod is looked up by reflection, so when it is not there nothing is asked.
/// </summary>
public sealed class SaveBackupAsk
{
    /// <summary>The type in the Save Backups mod that is asked.</summary>
    public const string TypeName = "SaveBackups.UpdateBackup";

    /// <summary>The method of <see cref="TypeName"/> that is called.</summary>
    public const string MethodName = "BeforeModUpdates";

    /// <summary>How long after one ask no other ask is made.</summary>
    public static readonly TimeSpan Quiet = TimeSpan.FromMinutes(10);

    private DateTime? _askedUtc;

    /// <summary>The mod's backup method as a call, or null where the type or a public static
    /// parameterless method returning int is not there.</summary>
    public static Func<int>? Find(Assembly? assembly)
    {
        var method = assembly?.GetType(TypeName, throwOnError: false)
            ?.GetMethod(MethodName, BindingFlags.Public | BindingFlags.Static, null, Type.EmptyTypes, null);
        // When the type or method is missing, method is null, so ReturnType is null and unequal to
        // int. This one check therefore covers both absence and a wrong return type.
        if (method?.ReturnType != typeof(int))
        {
            return null;
        }

        return () => (int)method.Invoke(null, null)!;
    }

    /// <summary>Whether to ask now: not within <see cref="Quiet"/> of the last ask, unless the
    /// clock has gone back since.</summary>
    public bool TakeTurn(DateTime nowUtc)
    {
        // Example: after an ask at 12:00, a call at 12:05 is refused. A call at 12:10, or at 11:50
        // after the clock was set back, is allowed and becomes the new ask time.
        if (_askedUtc is { } asked && nowUtc - asked < Quiet && nowUtc >= asked)
        {
            return false;
        }

        _askedUtc = nowUtc;
        return true;
    }
}
