/*
 * Maps a DllFacts to a set of Power values by checking its referenced type, member and native
 * import names against fixed name tables, and compares two such sets. Of first strips an Il2Cpp
 * prefix from type and member names, so interop-wrapped references match the same tables as plain
 * ones. It then runs one rule per power, and each rule reads the tables declared here. Added takes
 * a baseline and a newer collection of powers and returns the ones gained, always keeping
 * Unreadable. Managed names are matched ordinally, and native import names case-insensitively.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// Classifies what a DLL is capable of, grounded in the names its own metadata holds.
/// </summary>
/// <remarks>
/// Type and member names are matched exactly, or by namespace prefix for the network rule;
/// native imports by exact name or by prefix. <c>Contains</c> on substrings is avoided because a
/// plugin's own type can wrap a stdlib name and a substring would follow it:
/// <c>class MyDllWrapper : Registry</c> would otherwise trip <see cref="Power.Registry"/>.
/// </remarks>
public static class Powers
{
    // Network types matched by their exact name.
    static readonly HashSet<string> NetworkTypes = new(StringComparer.Ordinal)
    {
        "System.Net.WebClient",
        "System.Net.WebRequest",
        "System.Net.HttpWebRequest",
        "System.Net.FtpWebRequest",
        "System.Net.HttpListener",
        "System.Net.Dns",
        "UnityEngine.WWW",
    };

    // Any type in one of these namespaces counts as network use.
    static readonly string[] NetworkNamespaces = new[]
    {
        "System.Net.Http.",
        "System.Net.Sockets.",
        "System.Net.WebSockets.",
        "UnityEngine.Networking.",
    };

    /// <summary>
    /// Exact names; a reference to either process type counts as starting programs, with no member
    /// check.
    /// </summary>
    static readonly HashSet<string> ProgramTypes = new(StringComparer.Ordinal)
    {
        "System.Diagnostics.Process",
        "System.Diagnostics.ProcessStartInfo",
    };

    // Loading a native library or turning a function pointer into a delegate reaches native code
    // without a [DllImport] of its own.
    static readonly HashSet<string> NativeTypes = new(StringComparer.Ordinal)
    {
        "System.Runtime.InteropServices.NativeLibrary",
    };

    /// <summary>
    /// Entries are "Type::Member" strings, the same shape the stripped member list is compared in,
    /// so only that exact pair matches.
    /// </summary>
    static readonly HashSet<string> NativeMembers = new(StringComparer.Ordinal)
    {
        "System.Runtime.InteropServices.Marshal::GetDelegateForFunctionPointer",
    };

    /// <summary>
    /// Matched as whole "Type::Member" pairs, so every overload of one of these names falls on the
    /// same entry.
    /// </summary>
    static readonly HashSet<string> LoadingMembers = new(StringComparer.Ordinal)
    {
        "System.Reflection.Assembly::Load",
        "System.Reflection.Assembly::LoadFrom",
        "System.Reflection.Assembly::LoadFile",
        "System.Reflection.Assembly::UnsafeLoadFrom",
        "System.AppDomain::Load",
        "System.Runtime.Loader.AssemblyLoadContext::LoadFromStream",
        "System.Runtime.Loader.AssemblyLoadContext::LoadFromAssemblyPath",
        "System.Runtime.Loader.AssemblyLoadContext::LoadFromNativeImagePath",
        "System.Runtime.Loader.AssemblyLoadContext::LoadUnmanagedDllFromPath",
    };

    /// <summary>
    /// Referencing either type alone is enough for the registry power.
    /// </summary>
    static readonly HashSet<string> RegistryTypes = new(StringComparer.Ordinal)
    {
        "Microsoft.Win32.Registry",
        "Microsoft.Win32.RegistryKey",
    };

    /// <summary>
    /// Only this member trips OpensFiles, so referencing UnityEngine.Application for other members
    /// does not.
    /// </summary>
    static readonly HashSet<string> OpeningMembers = new(StringComparer.Ordinal)
    {
        "UnityEngine.Application::OpenURL",
    };

    // Native imports don't reference any managed stdlib type at all — a plugin can call
    // CreateProcess through [DllImport] with no System.Diagnostics.* anywhere in its metadata.
    // These are matched as case-insensitive prefixes, so encoding suffixes such as A/W still match.
    static readonly string[] ProgramImports = new[]
    {
        "CreateProcess", "ShellExecute", "WinExec",
        "NtCreateUserProcess", "ZwCreateUserProcess", "RtlCreateUserProcess",
        "NtCreateProcess", "ZwCreateProcess", "SHCreateProcess",
        "_spawn", "_wspawn", "_exec", "_wexec", "_popen", "_wpopen",
    };

    // Bare C-runtime process-spawning names, matched by whole name rather than a prefix, so that
    // "system" doesn't match something like "SystemTime".
    static readonly HashSet<string> ProgramImportNames = new(StringComparer.OrdinalIgnoreCase)
    {
        "system", "_system", "_wsystem", "popen",
        "execl", "execle", "execlp", "execlpe", "execv", "execve", "execvp", "execvpe",
        "spawnl", "spawnle", "spawnlp", "spawnlpe", "spawnv", "spawnve", "spawnvp", "spawnvpe",
    };

    /// <summary>
    /// Case-insensitive prefixes, so suffixed variants match too; for example "RegSetValueExW"
    /// starts with "RegSetValue".
    /// </summary>
    static readonly string[] RegistryImports = new[]
    {
        "RegOpenKey", "RegCreateKey", "RegSetValue", "RegSetKeyValue",
        "RegDeleteKey", "RegDeleteValue", "RegDeleteTree",
        "RegQueryValue", "RegQueryInfoKey", "RegGetValue",
        "RegEnumKey", "RegEnumValue",
        "RegLoadKey", "RegUnLoadKey", "RegSaveKey", "RegReplaceKey", "RegRestoreKey",
        "RegConnectRegistry", "RegCopyTree", "RegRenameKey", "RegOverridePredefKey",
        "SHSetValue", "SHGetValue", "SHQueryValue",
        "SHDeleteKey", "SHDeleteValue", "SHDeleteEmptyKey", "SHCopyKey",
        "SHRegSetUSValue", "SHRegWriteUSValue", "SHRegCreateUSKey", "SHRegOpenUSKey",
        "SHRegGetValue", "SHRegGetUSValue", "SHRegQueryUSValue",
        "SHRegDeleteUSValue", "SHRegDeleteEmptyUSKey",
        "SHRegSetPath", "SHRegGetPath",
    };

    /// <summary>
    /// On their own these match nothing; IsRegistryImport counts them only together with a Key or
    /// KeyEx suffix.
    /// </summary>
    static readonly string[] NtPrefixes = new[] { "Nt", "Zw" };

    /// <summary>
    /// Classifies what a DLL is capable of from the names its own metadata holds.
    /// </summary>
    /// <remarks>
    /// Every rule matches a <see cref="DllFacts.Types"/> or <see cref="DllFacts.Members"/> name
    /// exactly or by namespace prefix, or a <see cref="DllFacts.NativeImports"/> name or prefix,
    /// and never a substring — see the type-level remark for the avoidance this enforces.
    /// </remarks>
    /// <param name="facts">Every name the DLL's own metadata spells out.</param>
    /// <returns>Every power the DLL exercises, in no particular order; empty when nothing tripped.</returns>
    public static IReadOnlyCollection<Power> Of(DllFacts facts)
    {
        // Stripped copies are built once and reused by every rule below; NativeImports are left
        // unstripped.
        var types = facts.Types.Select(WithoutIl2CppPrefix).ToList();
        var members = facts.Members.Select(WithoutIl2CppPrefix).ToList();
        // A set, so a power tripped by several rules is returned once; facts with no matching
        // names give an empty set, not Unreadable.
        var powers = new HashSet<Power>();

        if (types.Any(IsNetwork))
        {
            powers.Add(Power.Network);
        }

        // Either the managed process types or a spawning native import is enough; an import named
        // "CreateProcessW" matches through the "CreateProcess" prefix.
        if (types.Any(ProgramTypes.Contains) || facts.NativeImports.Any(IsProgramImport))
        {
            powers.Add(Power.StartsPrograms);
        }

        // Any DllImport at all is enough: a plugin that P/Invokes reaches the OS without the
        // managed surface above, and that reachability is the capability being measured.
        if (facts.NativeImports.Count > 0 || types.Any(NativeTypes.Contains) || members.Any(NativeMembers.Contains))
        {
            powers.Add(Power.NativeCode);
        }

        // CarriesProgram is taken as it stands, so a carried assembly counts even when no loader
        // member is referenced.
        if (facts.CarriesProgram || members.Any(LoadingMembers.Contains))
        {
            powers.Add(Power.LoadsOtherCode);
        }

        if (types.Any(RegistryTypes.Contains) || facts.NativeImports.Any(IsRegistryImport))
        {
            powers.Add(Power.Registry);
        }

        // Member names are compared after prefix stripping, so both plain and Il2Cpp-wrapped
        // references to OpenURL match.
        if (members.Any(OpeningMembers.Contains))
        {
            powers.Add(Power.OpensFiles);
        }

        return powers;

        // Tries the exact name first, then the prefixes, both case-insensitively: "_wsystem"
        // matches by name and "ShellExecuteExW" by prefix, while "SystemTime" matches neither.
        bool IsProgramImport(string name) =>
            ProgramImportNames.Contains(name) || StartsWithAny(name, ProgramImports);
    }

    /// <returns>The powers in <paramref name="after"/> that weren't in <paramref name="before"/>, in a stable order; empty when nothing was added.</returns>
    /// <param name="before">What the baseline DLL exercised; empty for a DLL that isn't there yet.</param>
    /// <param name="after">What the DLL being compared exercised; empty for one that went away.</param>
    /// <remarks>
    /// An unreadable side is always reported: it isn't one of the capability grants, so it never
    /// hides behind the diff.
    /// </remarks>
    public static IReadOnlyList<Power> Added(IEnumerable<Power> before, IEnumerable<Power> after)
    {
        // Duplicates in the baseline don't matter; an empty baseline makes every power in after
        // count as added.
        var had = before.ToHashSet();

        // Distinct drops repeats, Unreadable bypasses the baseline check, and OrderBy sorts by
        // enum declaration order: with before {Network} and after {Registry, Network, Unreadable},
        // the result is [Unreadable, Registry].
        return after
            .Distinct()
            .Where(power => power == Power.Unreadable || !had.Contains(power))
            .OrderBy(power => power)
            .ToList();
    }

    /// <summary>
    /// Case-insensitive, because native import names are listed in one casing but may be spelled
    /// differently in a DLL.
    /// </summary>
    static bool StartsWithAny(string name, string[] prefixes) =>
        prefixes.Any(prefix => name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase));

    /// <summary>
    /// Matches an exact name or an ordinal namespace prefix: "System.Net.Sockets.Socket" matches
    /// through "System.Net.Sockets.", while "System.Net.Mail.SmtpClient" matches neither.
    /// </summary>
    static bool IsNetwork(string type)
        => NetworkTypes.Contains(type)
           || NetworkNamespaces.Any(prefix => type.StartsWith(prefix, StringComparison.Ordinal));

    /// <summary>
    /// Accepts a listed Reg or SH prefix, or an Nt or Zw name ending in Key or KeyEx, such as
    /// "NtSetValueKey"; the KeyEx test is needed because "ZwOpenKeyEx" doesn't end in "Key".
    /// </summary>
    static bool IsRegistryImport(string name)
        => StartsWithAny(name, RegistryImports)
           || (StartsWithAny(name, NtPrefixes)
               && (name.EndsWith("Key", StringComparison.OrdinalIgnoreCase)
                   || name.EndsWith("KeyEx", StringComparison.OrdinalIgnoreCase)));

    /// <summary>
    /// Slices off the six characters of "Il2Cpp", so "Il2CppSystem.Net.Dns" becomes
    /// "System.Net.Dns"; any other name is returned unchanged.
    /// </summary>
    static string WithoutIl2CppPrefix(string name)
        => name.StartsWith("Il2CppSystem.", StringComparison.Ordinal)
           || name.StartsWith("Il2CppMicrosoft.", StringComparison.Ordinal)
               ? name["Il2Cpp".Length..]
               : name;
}
