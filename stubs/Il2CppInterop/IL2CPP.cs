// Stand-in for Il2CppInterop.Runtime.IL2CPP, the static il2cpp_* API that calls into the game's
// GameAssembly. Here it answers from Il2CppRegistry, a class registry kept in this process, and reads
// objects, arrays and strings from native memory laid out as IL2CPP lays them out.
using System.Runtime.InteropServices;

namespace Il2CppInterop.Runtime;

public static unsafe class IL2CPP
{
    static Il2CppRegistry.Class? C(nint klass) => Il2CppRegistry.Classes.GetValueOrDefault(klass);
    static Il2CppRegistry.Field? F(nint field) => Il2CppRegistry.Fields.GetValueOrDefault(field);
    static Il2CppRegistry.TypeInfo? T(nint type) => Il2CppRegistry.Types.GetValueOrDefault(type);

    public static nint il2cpp_object_get_class(nint obj) => obj == 0 ? 0 : *(nint*)obj;
    public static nint il2cpp_class_from_type(nint type) => T(type)?.Klass ?? 0;
    public static int il2cpp_type_get_type(nint type) => T(type)?.Code ?? 0;
    public static nint il2cpp_class_get_type(nint klass) => C(klass)?.Type ?? 0;
    public static string? il2cpp_class_get_name_(nint klass) => C(klass)?.Name;
    public static nint il2cpp_class_get_parent(nint klass) => C(klass)?.Parent ?? 0;
    public static bool il2cpp_class_is_enum(nint klass) => C(klass) is { } known && known.EnumBase != 0;
    public static nint il2cpp_class_enum_basetype(nint klass) => C(klass)?.EnumBase ?? 0;
    public static bool il2cpp_class_is_valuetype(nint klass) => C(klass)?.IsValueType ?? false;
    public static nint il2cpp_class_get_element_class(nint klass) => C(klass)?.Element ?? 0;
    public static int il2cpp_array_element_size(nint arrayClass) => C(arrayClass)?.ElementSize ?? 0;
    public static int il2cpp_class_value_size(nint klass, ref uint align) { align = (uint)IntPtr.Size; return C(klass)?.ValueSize ?? 0; }

    public static bool il2cpp_class_is_assignable_from(nint klass, nint oklass)
    {
        for (var at = oklass; at != 0; at = il2cpp_class_get_parent(at))
            if (at == klass) return true;
        return false;
    }

    /// <summary>The field of that name on the class or, failing that, on its parents.</summary>
    public static nint il2cpp_class_get_field_from_name(nint klass, string name)
    {
        for (; C(klass) is { } known; klass = known.Parent)
            if (known.Fields.FirstOrDefault(field => F(field)?.Name == name) is var field and not 0) return field;
        return 0;
    }

    /// <summary>The class's own fields one by one; iter starts at zero and the end gives zero.</summary>
    public static nint il2cpp_class_get_fields(nint klass, ref nint iter)
    {
        var fields = C(klass)?.Fields;
        if (fields == null || iter >= fields.Count) return 0;
        return fields[(int)iter++];
    }

    public static string? il2cpp_field_get_name_(nint field) => F(field)?.Name;
    public static nint il2cpp_field_get_type(nint field) => F(field)?.Type ?? 0;
    public static uint il2cpp_field_get_offset(nint field) => (uint)(F(field)?.Offset ?? 0);
    public static int il2cpp_field_get_flags(nint field) => F(field)?.Flags ?? 0;

    /// <summary>Writes a static field's value (a constant here) as eight bytes.</summary>
    public static void il2cpp_field_static_get_value(nint field, void* value) =>
        *(long*)value = F(field)?.Constant ?? 0;

    public static uint il2cpp_array_length(nint array) => array == 0 ? 0 : (uint)*(nint*)(array + 3 * IntPtr.Size);
    public static int il2cpp_string_length(nint text) => text == 0 ? 0 : *(int*)(text + 2 * IntPtr.Size);
    public static char* il2cpp_string_chars(nint text) => (char*)(text + 2 * IntPtr.Size + 4);

    public static string? Il2CppStringToManaged(nint text) => text == 0 ? null : new string(il2cpp_string_chars(text), 0, il2cpp_string_length(text));

    /// <summary>A new game string: object header, length, then the UTF-16 characters and a zero.</summary>
    public static nint ManagedStringToIl2Cpp(string? text)
    {
        if (text == null) return 0;
        var size = 2 * IntPtr.Size + 4 + 2 * (text.Length + 1);
        var at = Marshal.AllocHGlobal(size);
        new Span<byte>((void*)at, size).Clear();
        *(nint*)at = Il2CppRegistry.ClassFor(typeof(string));
        *(int*)(at + 2 * IntPtr.Size) = text.Length;
        text.AsSpan().CopyTo(new Span<char>(il2cpp_string_chars(at), text.Length));
        return at;
    }

    public static nint il2cpp_domain_get() => Il2CppRegistry.Domain;

    public static nint* il2cpp_domain_get_assemblies(nint domain, ref uint size)
    {
        size = (uint)Il2CppRegistry.Images.Count;
        var list = (nint*)Marshal.AllocHGlobal(IntPtr.Size * Math.Max(1, Il2CppRegistry.Images.Count));
        for (var i = 0; i < Il2CppRegistry.Images.Count; i++) list[i] = Il2CppRegistry.Images[i].Handle;
        return list;
    }

    public static nint il2cpp_assembly_get_image(nint assembly) => assembly;
    public static string? il2cpp_image_get_name_(nint image) => Il2CppRegistry.Images.FirstOrDefault(each => each.Handle == image)?.Name;
    public static uint il2cpp_image_get_class_count(nint image) => (uint)(Il2CppRegistry.Images.FirstOrDefault(each => each.Handle == image)?.Classes.Count ?? 0);
    public static nint il2cpp_image_get_class(nint image, uint index) => Il2CppRegistry.Images.First(each => each.Handle == image).Classes[(int)index];
    public static string? il2cpp_method_get_name_(nint method) => Il2CppRegistry.Methods.GetValueOrDefault(method);

    /// <summary>A zeroed object of the class's instance size, with the class at offset zero.</summary>
    public static nint il2cpp_object_new(nint klass)
    {
        var size = Math.Max(2 * IntPtr.Size, C(klass)?.InstanceSize ?? 0);
        var obj = Marshal.AllocHGlobal(size);
        new Span<byte>((void*)obj, size).Clear();
        *(nint*)obj = klass;
        return obj;
    }
}
