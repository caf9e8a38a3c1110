/*
 * Reads a mod DLL, from disk or from uploaded bytes, with Mono.Cecil. It reports the DLL's plugin
 * GUIDs along with the type and member references it makes, the native entry points it declares,
 * and whether it embeds another program. Any exception while opening or reading becomes an
 * Unreadable result carrying the message.
 */
using ModManager.Core;
using Mono.Cecil;

namespace ModManager.Adapters;

/// <summary>
///   Reads a mod DLL without loading it. Cecil only reads the file, so
///   a DLL that cannot be loaded here (for example one that needs the
///   game's own code at run time) still yields its plugins.
/// </summary>
internal static class DllScanner
{
    /// <summary>A DLL on disk, read without holding it open.</summary>
    internal static DllScan File(string path)
    {
        try
        {
            // The share flags let other code write, rename or delete the file while it is being
            // read here.
            using var stream = new FileStream(
                path, FileMode.Open, FileAccess.Read,
                FileShare.Read | FileShare.Write | FileShare.Delete);
            return Scan(stream);
        }
        catch (Exception error)
        {
            return new DllScan.Unreadable(error.Message);
        }
    }

    /// <summary>An uploaded DLL, read from memory.</summary>
    internal static DllScan Bytes(byte[] bytes)
    {
        try
        {
            using var stream = new MemoryStream(bytes, writable: false);
            return Scan(stream);
        }
        catch (Exception error)
        {
            return new DllScan.Unreadable(error.Message);
        }
    }

    private static DllScan Scan(Stream stream)
    {
        // InMemory makes Cecil read the whole stream up front, so the result no longer depends on
        // the stream once it has been read.
        var read = new ReaderParameters
        {
            ReadingMode = ReadingMode.Deferred,
            InMemory = true
        };

        using var assembly = AssemblyDefinition.ReadAssembly(stream, read);
        ModuleDefinition module = assembly.MainModule;

        var pluginGuids = PluginFileReader.Read(assembly)
            .Select(plugin => plugin.Guid).ToList();

        var typeUses = module.GetTypeReferences()
            .Select(type => type.FullName).ToList();

        // Each member is keyed as its declaring type's element type name, which drops generic
        // arguments, then "::", then the member name.
        var memberUses = module.GetMemberReferences()
            .Where(member => member.DeclaringType is not null)
            .Select(member => $"{member.DeclaringType.GetElementType().FullName}::{member.Name}")
            .ToList();

        var dllCalls = module.GetTypes()
            .SelectMany(type => type.Methods)
            .Where(method => method.IsPInvokeImpl)
            .Select(method => method.PInvokeInfo?.EntryPoint ?? method.Name)
            .ToList();

        bool carriesProgram =
            module.Resources.OfType<EmbeddedResource>().Any(IsProgram);
        return new DllScan.Read(pluginGuids,
            new DllFacts(typeUses, memberUses, dllCalls, carriesProgram));
    }

    private static bool IsProgram(EmbeddedResource resource)
    {
        using Stream stream = resource.GetResourceStream();
        // An embedded resource counts when its first two bytes are the MZ header that Windows
        // executables and DLLs begin with.
        return stream.ReadByte() == 'M' && stream.ReadByte() == 'Z';
    }
}
