/*
 * Reads a mod assembly with Mono.Cecil and measures how well it still fits the installed game.
 * Every type reference, member reference and Harmony patch target that lives in a game assembly is
 * resolved against the game's interop DLLs, and the ones that no longer resolve are collected as
 * missing. Along the way it records which configuration tables the mod writes into, through
 * dictionary writes, row property setters or whole-table setters. It also records whether the mod
 * imports memory-rewriting natives or touches detour types. The constructor builds one resolver
 * that every Check call shares, so all checks must happen before Dispose, and answers that cannot
 * be decided are left out of the count rather than counted as missing.
 */
using System.Text.RegularExpressions;

using ModManager.Core;

using Mono.Cecil;

using Path = System.IO.Path;

namespace ModManager.Adapters;

/// <summary>
/// The game assemblies a mod's IL is checked against.
/// </summary>
/// <remarks>
/// <para>
/// A mod pinned to an older build does not fail when the game has moved on; it fails later,
/// as a missing method or a row written into a table that no longer exists. This is the one
/// place a mod result can be refused before any of that runs.
/// </para>
/// <para>
/// Resolving is the expensive part, so one resolver is kept for the whole run rather than one
/// per mod; the assemblies it has read are held until <see cref="Dispose"/>.
/// </para>
/// </remarks>
internal sealed class GameReferences : IDisposable
{
    /// <summary>
    /// Simple names of every DLL in the interop directory, without extension and compared
    /// case-insensitively; a reference counts as the game's only when its scope is one of these
    /// names.
    /// </summary>
    private readonly HashSet<string> _game;

    /// <summary>
    /// How many levels of a type's base chain are searched for a patched member before the
    /// answer is given up as unknown.
    /// </summary>
    private const int MaxBaseTypes = 32;

    /// <summary>
    /// Shared by all Check calls, so assemblies it has already read are reused across mods.
    /// </summary>
    private readonly DefaultAssemblyResolver _resolver = new();

    public GameReferences(string interop, string core)
    {
        // Dropping the default working and bin directories limits resolution to the game's
        // directories and the runtime's, so the installed build is what answers.
        this._resolver.RemoveSearchDirectory(".");
        this._resolver.RemoveSearchDirectory("bin");
        this._resolver.AddSearchDirectory(interop);
        this._resolver.AddSearchDirectory(core);

        // The runtime's own directory answers references to the base class library.
        var host = Path.GetDirectoryName(typeof(object).Assembly.Location);
        if (host is { Length: > 0 })
        {
            this._resolver.AddSearchDirectory(host);
        }

        // For example, interop/Game.dll becomes "Game"; OfType<string> drops any null file name.
        this._game = Directory.EnumerateFiles(interop, "*.dll").Select(Path.GetFileNameWithoutExtension).OfType<string>()
            .ToHashSet(StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// What a mod DLL names from the game, and what it writes through, or <c>null</c> when it
    /// cannot be read at all.
    /// </summary>
    public GameFit? Check(string dllPath)
    {
        try
        {
            // The wide FileShare lets the file open even while another process holds it for
            // writing or deleting.
            using var stream = new FileStream(dllPath, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Write | FileShare.Delete);
            // With InMemory the whole file is copied into memory up front, so the module does not
            // rely on the stream after reading.
            var reader = new ReaderParameters { AssemblyResolver = this._resolver, ReadingMode = ReadingMode.Deferred, InMemory = true };
            using var module = ModuleDefinition.ReadModule(stream, reader);
            return this.Check(module);
        }
        catch (Exception)
        {
            // Not a readable assembly, for any of a hundred reasons. What it names from the
            // game cannot be counted, so the file is left alone rather than refused.
            return null;
        }
    }

    /// <summary>
    /// Counts the game types, members and patch targets the module names, which of them the
    /// game no longer has, which game tables it writes, and whether it rewrites code.
    /// </summary>
    private GameFit Check(ModuleDefinition module)
    {
        var missing = new List<string>();
        var usages = new List<string>();
        var checkedCount = 0;

        // A null answer means undecidable and is neither counted nor reported; true is counted;
        // false is counted and its name added to missing. For example, notes of true, false and
        // null give a checkedCount of 2 and one missing name.
        void Note(bool? isThere, string name)
        {
            if (isThere is not { } present)
            {
                return;
            }

            checkedCount++;
            if (!present)
            {
                missing.Add(name);
            }
        }
        // Starts from the native imports; the member scan below can only raise this to true, never
        // clear it.
        var codeWrites = CallsCodeWriter(module);
        foreach (var type in module.GetTypeReferences().Where(this.IsGame))
        {
            // A readable lookup that resolved to null means the type is gone from this build; a
            // lookup that threw is skipped entirely.
            var (readable, definition) = Lookup(type);
            if (readable)
            {
                Note(definition != null, Name(type));
            }
        }

        foreach (var member in module.GetMemberReferences())
        {
            if (member is MethodReference method && this.TableWrite(method) is { } table)
            {
                usages.Add(table);
            }

            // A native detour rewrites already-compiled method bodies in memory, not its own IL,
            // so a reference to a detour type counts the same as a byte-rewriting call.
            if (IsDetour(member))
            {
                codeWrites = true;
            }

            // Specifications are stripped first, so a member on a generic instance such as
            // Holder<int> is checked against the open game type.
            var receiver = DeclaringTypeOf(member);
            if (receiver != null && this.IsGame(receiver))
            {
                var (readable, definition) = Lookup(receiver);
                if (readable)
                {
                    // When the declaring type itself is gone, each member on it is reported under
                    // the type's name alone, so one missing type can appear once per member that
                    // names it.
                    Note(definition is null ? false : HasMember(member), definition is null ? Name(receiver) : Name(receiver) + "::" + member.Name);
                }
            }
        }

        // Patch targets are named by attribute rather than referenced, and are most of a Harmony mod's references to the game.
        foreach (var (source, to) in PatchTargets(module))
        {
            if (this.IsGame(source))
            {
                var (readable, definition) = Lookup(source);
                if (readable)
                {
                    // HasByName compares names only, so overloads are not told apart; PatchTargets
                    // only yields non-null names, which the ! relies on.
                    Note(definition is null ? false : HasByName(definition, to!), definition is null ? Name(source) : Name(source) + "::" + to);
                }
            }
        }

        return GameFit.Of(checkedCount, missing, usages, codeWrites);
    }

    /// <summary>
    /// Whether a member belongs to a native detour type.
    /// </summary>
    private static bool IsDetour(MemberReference member)
    {
        var owner = DeclaringTypeOf(member);
        return owner != null && (owner.Name.Contains("NativeDetour", StringComparison.Ordinal) ||
                                 owner.Name.Contains("DetourProvider", StringComparison.Ordinal));
    }

    /// <summary>
    /// Whether <paramref name="module" /> declares a native import that rewrites memory or
    /// installs a native detour.
    /// </summary>
    /// <remarks>
    /// The entry point is matched when one is given, otherwise the method's own name.
    /// </remarks>
    private static bool CallsCodeWriter(ModuleDefinition module)
    {
        // The DllImport entry point is used when set, otherwise the managed method name.
        var natives = module.GetTypes().SelectMany(type => type.Methods).Where(method => method.IsPInvokeImpl)
            .Select(method => method.PInvokeInfo?.EntryPoint ?? method.Name);
        return natives.Any(IsCodeWriter);
    }

    /// <summary>
    /// Matches exact names from CodeWriters or any entry starting with either prefix, all
    /// case-sensitive.
    /// </summary>
    private static bool IsCodeWriter(string entry) =>
        CodeWriters.Contains(entry) ||
        entry.StartsWith("Dobby", StringComparison.Ordinal) ||
        entry.StartsWith("MH_", StringComparison.Ordinal);

    /// <summary>
    /// The table a write goes through, when the thing written is a row.
    /// </summary>
    /// <remarks>
    /// What is recorded is the table the write lands in, so many writes into one table are
    /// reported under the one name.
    /// </remarks>
    private string? TableWrite(MethodReference method)
    {
        // A dictionary's writes reach one table by its value type, which is the only place
        // that name can be read from.
        if (method.DeclaringType is GenericInstanceType { ElementType.Name: "Dictionary`2" } dictionary)
        {
            // For example, set_Item on Dictionary<int, Config_Item> gives "Config_Item", while
            // TryGetValue, or a value type that is not a game row, gives null.
            return RowWrites.Contains(method.Name) ? this.RowTableOf(dictionary) : null;
        }

        var receiver = DeclaringTypeOf(method);
        // Only property setters declared on game types go on to the row and ConfigManager checks
        // below.
        if (receiver == null || !this.IsGame(receiver) || !method.Name.StartsWith("set_", StringComparison.Ordinal))
        {
            return null;
        }

        if (IsRowClass(receiver))
        {
            // Every row property setter is `set_<BackingField>`; only the field names the table.
            return receiver.Name + "." + PropertyOf(method.Name[4..]);
        }

        // A ConfigManager setter that takes a whole dictionary replaces the table it holds.
        if (receiver.Name == "ConfigManager" && method.Parameters.Count == 1 &&
            method.Parameters[0].ParameterType is GenericInstanceType parameterType)
        {
            // For example, a ConfigManager setter taking a Dictionary<int, Config_Item> reports
            // "Config_Item"; any other ConfigManager setter gives null.
            return this.RowTableOf(parameterType);
        }

        return null;
    }

    /// <summary>
    /// The row class a game dictionary holds as its values, when it is one of the game's own rows.
    /// </summary>
    private string? RowTableOf(GenericInstanceType dictionary) => dictionary.GenericArguments.Count == 2 &&
                                                                  dictionary.GenericArguments[1] is { } row &&
                                                                  this.IsGame(row) && IsRowClass(row)
        ? row.Name
        : null;

    /// <summary>
    /// Game configuration row classes share the <c>Config_</c> prefix.
    /// </summary>
    private static bool IsRowClass(TypeReference type) => type.Name.StartsWith("Config_", StringComparison.Ordinal);

    /// <summary>
    /// The property an auto-property backing field names, or the name itself when it is not one.
    /// </summary>
    private static string PropertyOf(string name)
    {
        // For example, "_Hp_k__BackingField" yields "Hp", while a plain "Hp" does not match and is
        // returned unchanged.
        var match = BackingField.Match(name);
        return match is { Success: true } ? match.Groups[1].Value : name;
    }

    /// <summary>
    /// The type a member hangs off, with type specifications stripped off, or <c>null</c> for
    /// arrays and generic parameters.
    /// </summary>
    private static TypeReference? DeclaringTypeOf(MemberReference member)
    {
        var type = member.DeclaringType;
        // Peels generic instances, pointers, by-ref types and other specifications down to their
        // element type; an array anywhere in that chain means the member belongs to the runtime
        // array rather than to a game type.
        while (type is TypeSpecification specification)
        {
            if (type is ArrayType)
            {
                return null;
            }

            type = specification.ElementType;
        }

        // A generic parameter has no declaring assembly to resolve against.
        return type is null or GenericParameter ? null : type;
    }

    /// <summary>
    /// True for the game's own assemblies and nothing else: the BCL and UnityEngine ship with
    /// every build of the game and cannot be what goes stale.
    /// </summary>
    private bool IsGame(TypeReference type)
    {
        var scope = type.Scope?.Name;
        // A scope can be a module name carrying ".dll" or an assembly name without it; both reduce
        // to one key, so "Game.dll" and "Game" both match "Game".
        return scope is { Length: > 0 } && this._game.Contains(scope.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) ? scope[..^4] : scope);
    }

    /// <summary>
    /// The game's definition of a type, or <c>null</c> when it is not there; not readable when
    /// resolving it failed.
    /// </summary>
    private static (bool Readable, TypeDefinition? Type) Lookup(TypeReference type)
    {
        try
        {
            // A null from Resolve is the definite answer that the type is gone; an exception, such
            // as the assembly not being found, marks the result unreadable so it is skipped rather
            // than reported.
            return (true, type.Resolve());
        }
        catch (Exception)
        {
            return (false, null);
        }
    }

    /// <summary>
    /// Whether the game declares the method or field, or <c>null</c> when the member is neither
    /// or could not be resolved.
    /// </summary>
    private static bool? HasMember(MemberReference member)
    {
        try
        {
            // Resolve matches the full signature, so a method whose parameters changed counts as
            // missing; members that are neither methods nor fields yield null and go uncounted.
            return member is MethodReference method ? method.Resolve() != null : member is FieldReference field ? field.Resolve() != null : null;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Whether a type or one of its base types declares a method or property of that name, or
    /// <c>null</c> when that cannot be said.
    /// </summary>
    private static bool? HasByName(TypeDefinition type, string name)
    {
        try
        {
            // Each step resolves the next base type; a base type in an assembly that cannot be
            // found throws and ends in null.
            for (var depth = 0; depth < MaxBaseTypes && type != null; type = type.BaseType.Resolve(), depth++)
            {
                if (type.Methods.Any(method => method.Name == name) || type.Properties.Any(property => property.Name == name))
                {
                    return true;
                }

                // Reaching the root of the chain without a match is a definite no.
                if (type.BaseType == null)
                {
                    return false;
                }
            }

            // Reached when the depth limit runs out or a base type resolves to null.
            return null;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// What a module's <c>[HarmonyPatch]</c> attributes patch, each target once.
    /// </summary>
    /// <remarks>
    /// A method's attribute completes what its class's attribute leaves out. A target is only
    /// kept when both the type and the member name are known.
    /// </remarks>
    private static IEnumerable<(TypeReference, string?)> PatchTargets(ModuleDefinition module)
    {
        var targets = new List<(TypeReference, string?)>();
        foreach (var type in module.GetTypes())
        {
            // With ?? default, a class without the attribute yields (null, null), so it adds no
            // target of its own and leaves nothing for its methods to inherit.
            var (declared, name) = Target(type.CustomAttributes) ?? default;
            if (declared != null && name != null)
            {
                targets.Add((declared, name));
            }

            foreach (var method in type.Methods.Where(method => method.HasCustomAttributes))
            {
                if (Target(method.CustomAttributes) is { } methodTarget)
                {
                    // What the method's own attribute does not say is what holds the class,
                    // so what those bind to is what the game provides for that class.
                    var source = methodTarget.Declared ?? declared;
                    // For example, a class marked [HarmonyPatch(typeof(Player))] with a method
                    // marked [HarmonyPatch("Update")] gives (Player, "Update"); when the method's
                    // attribute names its own type, that type replaces the class's.
                    if (source != null && (methodTarget.Name ?? name) is { } bound)
                    {
                        targets.Add((source, bound));
                    }
                }
            }
        }

        // Keeps the first target for each full type name plus member, in the order found.
        return targets.GroupBy(target => target.Item1.FullName + "::" + target.Item2).Select(group => group.First());
    }

    /// <summary>
    /// What the <c>[HarmonyPatch]</c> attributes name, where an argument that is a type is the
    /// class the member is on and one that is a string is the member, or <c>null</c> when there
    /// is no such attribute.
    /// </summary>
    private static (TypeReference? Declared, string? Name)? Target(IEnumerable<CustomAttribute> attributes)
    {
        (TypeReference? Declared, string? Name)? target = null;
        foreach (var attribute in attributes)
        {
            if (attribute.AttributeType.Name != "HarmonyPatch")
            {
                continue;
            }

            TypeReference? declared = null;
            string? name = null;
            try
            {
                // Arguments that are neither a string nor a type, such as enum values or arrays,
                // are ignored.
                var arguments = attribute.ConstructorArguments.Select(argument => argument.Value).ToList();
                var names = arguments.OfType<string>().ToList();
                declared = arguments.OfType<TypeReference>().FirstOrDefault();

                // Without a type, several strings cannot be told apart, so none of them is taken.
                name = declared is null && names.Count > 1 ? null : names.FirstOrDefault();
            }
            catch (Exception)
            {
                // An argument that cannot be read leaves this attribute naming nothing.
            }

            // Several HarmonyPatch attributes on one member fold together: a later attribute's
            // non-null parts replace earlier ones, and its null parts keep what came before.
            target = (declared ?? target?.Declared, name ?? target?.Name);
        }

        return target;
    }

    /// <summary>
    /// GetElementType drops generic arguments and other specifications, and nested types are
    /// written with '.' in place of Cecil's '/'.
    /// </summary>
    private static string Name(TypeReference type) => type.GetElementType().FullName.Replace('/', '.');

    /// <summary>
    /// The dictionary methods that write into a game table.
    /// </summary>
    private static readonly HashSet<string> RowWrites = new(StringComparer.Ordinal) { "Add", "TryAdd", "set_Item", "Remove", "Clear" };

    /// <summary>
    /// Captures Name from names of the form _Name_k__BackingField.
    /// </summary>
    private static readonly Regex BackingField = new("^_(.+)_k__BackingField$", RegexOptions.CultureInvariant);

    /// <summary>
    /// What a mod reaches for itself to rewrite memory.
    /// </summary>
    private static readonly HashSet<string> CodeWriters = new(StringComparer.Ordinal)
    {
        "VirtualProtect", "VirtualProtectEx", "WriteProcessMemory", "NtProtectVirtualMemory", "NtWriteVirtualMemory",
    };

    /// <summary>
    /// Releases the assemblies the shared resolver has read; Check must not be called after this.
    /// </summary>
    public void Dispose() => this._resolver.Dispose();
}
