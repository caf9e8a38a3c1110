/*
 * The other half of CodeScan: the game's il2cpp images in the order the naming walk visits them,
 * and the search of one class for the methods the mods claim code in.
 */
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.Runtime;
using Il2CppInterop.Runtime.Runtime.VersionSpecific.Class;

namespace ModManager.Adapters;

internal sealed partial class CodeScan
{
    /// <summary>Every image of the game's domain, the game's own code first (see RankOf).</summary>
    private static unsafe IEnumerable<nint> Images()
    {
        uint count = 0;
        nint* assemblies = IL2CPP.il2cpp_domain_get_assemblies(IL2CPP.il2cpp_domain_get(), ref count);
        var images = new List<(nint Image, string Name)>();
        for (uint i = 0; assemblies != null && i < count; i++)
        {
            nint image = IL2CPP.il2cpp_assembly_get_image(assemblies[i]);
            if (image != nint.Zero)
                images.Add((image, IL2CPP.il2cpp_image_get_name_(image) ?? ""));
        }
        // OrderBy is stable, so images of one rank keep the domain's order.
        return images.OrderBy(each => RankOf(each.Name)).Select(each => each.Image).ToList();
    }

    /// <summary>
    ///   Notes where each claimed method of the class starts, under its full name, and takes the names found off
    ///   what is still looked for; a type with nothing left to look for is taken off altogether.
    /// </summary>
    private static unsafe void FindClaimed(nint klass, string className, HashSet<string> names, Naming naming)
    {
        INativeClassStruct wrapped = UnityVersionHandler.Wrap((Il2CppClass*)klass);
        Il2CppMethodInfo** methods = wrapped.Methods;
        var found = new HashSet<string>(StringComparer.Ordinal);

        for (int j = 0; methods != null && j < wrapped.MethodCount; j++)
        {
            Il2CppMethodInfo* method = methods[j];
            if (method == null || IL2CPP.il2cpp_method_get_name_((nint)method) is not { } name || !names.Contains(name))
                continue;

            found.Add(name);
            // Every overload of the name counts; one whose code lies outside the compared code adds no start.
            if (naming.Found.RvaOf(UnityVersionHandler.Wrap(method).MethodPointer) is not { } at)
                continue;

            string full = $"{className}.{name}";
            if (!naming.Starts.TryGetValue(full, out List<uint>? starts))
                naming.Starts[full] = starts = new List<uint>();
            if (!starts.Contains(at))
                starts.Add(at);
        }

        names.ExceptWith(found);
        if (names.Count == 0)
            naming.ClaimTypes.Remove(className);
    }
}
