/*
 * Reads BepInEx plugin, patcher and relation attributes and embedded resources from an assembly
 * file by comparing attribute type names as strings. Each public entry point opens the file
 * through Open, which copies it into memory so the file handle closes at once. It then walks the
 * main module's types and builds plain lists before the assembly is disposed. Assembly metadata
 * pairs are read once and shared by every plugin found, while relations come per type from
 * RelationsOf.
 */
using System.IO;
using Mono.Cecil;
using Mono.Cecil.Cil;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// Reads plugin declarations out of a plugin assembly on disk, without loading or
/// running it. These are the BepInEx plugin attributes, their declared relations and
/// the assembly's metadata.
///
/// Mono.Cecil only. The file is opened with shared read and write access, so an
/// assembly that is already loaded can still be read.
/// </summary>
internal static class PluginFileReader
{
    private const string PluginAttribute = "BepInEx.BepInPlugin";
    private const string DependencyAttribute = "BepInEx.BepInDependency";
    private const string IncompatibilityAttribute = "BepInEx.BepInIncompatibility";
    private const string MetadataAttribute = "System.Reflection.AssemblyMetadataAttribute";
    private const string PatcherAttribute = "BepInEx.Preloader.Core.Patching.PatcherPluginInfoAttribute";

    public static IReadOnlyList<PluginFile> Read(string path)
    {
        // The assembly is disposed when this method returns, which is safe only because the inner
        // Read materializes its lists with ToList.
        using var assembly = Open(path);
        return Read(assembly);
    }

    public static IReadOnlyList<PluginFile> Read(AssemblyDefinition assembly)
    {
        // Only two-argument metadata attributes count; a non-string key becomes an empty string
        // while the value is kept as read, possibly null, and this one list is shared by every
        // plugin of the assembly.
        var metadata = assembly.CustomAttributes
            .Where(attribute => attribute.AttributeType.FullName == MetadataAttribute
                                && attribute.ConstructorArguments.Count == 2)
            .Select(attribute => new KeyValuePair<string, string>(
                attribute.ConstructorArguments[0].Value as string ?? "",
                attribute.ConstructorArguments[1].Value as string))
            .ToList();

        // Cecil's GetTypes includes nested types, and each matching three-argument plugin
        // attribute yields its own entry, so one type can give several; entries whose first
        // argument is not a non-empty string are dropped.
        return assembly.MainModule.GetTypes()
            .SelectMany(type => type.CustomAttributes
                .Where(attribute => attribute.AttributeType.FullName == PluginAttribute
                                    && attribute.ConstructorArguments.Count == 3)
                .Select(attribute => new PluginFile(
                    Guid: Text(attribute, 0),
                    Name: Text(attribute, 1),
                    Version: Text(attribute, 2),
                    Metadata: metadata,
                    Relations: RelationsOf(type))))
            .Where(plugin => plugin.Guid.Length > 0)
            .ToList();
    }

    public static IReadOnlyList<string> PatcherGuids(string path)
    {
        using var assembly = Open(path);
        return assembly.MainModule.GetTypes()
            .SelectMany(type => type.CustomAttributes
                .Where(attribute => attribute.AttributeType.FullName == PatcherAttribute
                                    && attribute.ConstructorArguments.Count == 3))
            .Select(attribute => Text(attribute, 0))
            .Where(guid => guid.Length > 0)
            .ToList();
    }

    public static byte[]? Resource(string path, string name, int maxBytes)
    {
        using var assembly = Open(path);
        var resource = assembly.MainModule.Resources.OfType<EmbeddedResource>()
            .FirstOrDefault(found => found.Name == name);
        if (resource == null) return null;
        using var stream = resource.GetResourceStream();
        // An oversized resource is not copied: the caller gets a zero-filled array one byte longer
        // than the limit, so a length above maxBytes marks it, for example 1025 bytes for a limit
        // of 1024.
        if (stream.Length > maxBytes) return new byte[maxBytes + 1];
        using var copy = new MemoryStream();
        stream.CopyTo(copy);
        return copy.ToArray();
    }

    private static AssemblyDefinition Open(string path)
    {
        // Share read AND write access: a game plugin is routinely loaded with write
        // sharing, and sharing write makes that handle compatible with our read (the
        // documentation requires concurrent opens with different access to agree).
        using var file = new FileStream(path, FileMode.Open, FileAccess.Read,
            FileShare.Read | FileShare.Write | FileShare.Delete);
        // Cecil reads a stream it is handed lazily (InMemory only copies a file it opens itself),
        // so the file is copied into memory here, which lets the using above close the file when
        // this method returns while deferred reads still work.
        var copy = new MemoryStream();
        file.CopyTo(copy);
        copy.Position = 0;
        return AssemblyDefinition.ReadAssembly(copy, new ReaderParameters
        {
            ReadingMode = ReadingMode.Deferred,
            InMemory = true,

        });
    }

    private static IReadOnlyList<DeclaredRelation> RelationsOf(TypeDefinition type)
    {
        var relations = new List<DeclaredRelation>();
        foreach (var attribute in type.CustomAttributes)
        {
            switch (attribute.AttributeType.FullName)
            {
                case DependencyAttribute:
                    // Dependencies are parsed from the raw attribute blob, with the constructor
                    // overload deciding how the second argument is read; a null result adds
                    // nothing.
                    if (DependencyBlob.Parse(attribute.GetBlob(), IsVersionRange(attribute)) is { } parsed)
                        relations.Add(parsed);
                    break;
                case IncompatibilityAttribute:
                    // An incompatibility counts only when its first argument is a non-empty
                    // string, and it carries no version.
                    if (attribute.ConstructorArguments.Count > 0
                        && attribute.ConstructorArguments[0].Value is string guid && guid.Length > 0)
                        relations.Add(new DeclaredRelation(RelationKind.DoesNotWorkWith, guid, null));
                    break;
            }
        }
        return relations;
    }

    // [BepInDependency(string, DependencyFlags)] and [BepInDependency(string, string)]
    // share one TypeRef identity; only the second argument's metadata type tells them
    // apart.
    private static bool IsVersionRange(CustomAttribute attribute)
    {
        var parameters = attribute.Constructor.Parameters;
        return parameters.Count > 1 && parameters[1].ParameterType.FullName == "System.String";
    }

    /// <summary>
    /// Null or non-string arguments become an empty string, which the callers' length checks then
    /// filter out.
    /// </summary>
    private static string Text(CustomAttribute attribute, int index)
        => attribute.ConstructorArguments[index].Value as string ?? "";
}
