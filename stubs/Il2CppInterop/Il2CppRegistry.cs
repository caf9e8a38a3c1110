// Stand-in for what GameAssembly holds at run time: the il2cpp images, classes, fields, types and
// method infos that the IL2CPP stand-in answers from. Every handle is a small native block, so
// handles are real, distinct pointers; a method info holds its code pointer at offset zero and a
// class's method list is a native array, as IL2CPP lays them out. Whoever plays the game registers
// its classes here and binds each to its interop type; the interop types then keep their objects in
// native memory and read and write their fields in place (FieldAt, Load, Store), as generated
// interop code does.
using System.Runtime.InteropServices;
using Il2CppInterop.Runtime.InteropTypes;

namespace Il2CppInterop.Runtime;

public static unsafe class Il2CppRegistry
{
    public sealed record Image(nint Handle, string Name, List<nint> Classes);
    public sealed class Class
    {
        public string Name = "";
        public nint Parent, Type, Element, EnumBase;
        public bool IsValueType;
        public int ElementSize, ValueSize, InstanceSize;
        public List<nint> Fields = new();
        public List<nint> MethodList = new();
        public nint Methods;
    }
    public sealed record Field(string Name, nint Type, int Offset, int Flags, long Constant);
    public sealed record TypeInfo(int Code, nint Klass);

    internal static readonly Dictionary<nint, Class> Classes = new();
    internal static readonly Dictionary<nint, Field> Fields = new();
    internal static readonly Dictionary<nint, TypeInfo> Types = new();
    internal static readonly Dictionary<nint, string> Methods = new();
    internal static readonly List<Image> Images = new();
    internal static readonly nint Domain = Block(IntPtr.Size);
    private static readonly Dictionary<Type, nint> Bound = new();

    /// <summary>Where an array's elements start: after its object header, bounds and length.</summary>
    public static readonly int ArrayData = 4 * IntPtr.Size;

    static nint Block(int size)
    {
        var at = Marshal.AllocHGlobal(size);
        new Span<byte>((void*)at, size).Clear();
        return at;
    }

    public static nint AddImage(string name)
    {
        var image = new Image(Block(16), name, new());
        Images.Add(image);
        return image.Handle;
    }

    /// <summary>A class in an image; its own type (code Class, or ValueType for a value type) comes with it.</summary>
    public static nint AddClass(nint image, string name, nint parent = 0, bool isValueType = false, int instanceSize = 0)
    {
        var klass = Block(16);
        Classes[klass] = new Class { Name = name, Parent = parent, IsValueType = isValueType, InstanceSize = instanceSize };
        Classes[klass].Type = AddType(isValueType ? 0x11 : 0x12, klass);
        Images.FirstOrDefault(each => each.Handle == image)?.Classes.Add(klass);
        return klass;
    }

    public static Class ClassOf(nint klass) => Classes[klass];

    public static nint AddType(int code, nint klass = 0)
    {
        var type = Block(16);
        Types[type] = new TypeInfo(code, klass);
        return type;
    }

    public static nint AddField(nint klass, string name, nint type, int offset, int flags = 0, long constant = 0)
    {
        var field = Block(16);
        Fields[field] = new Field(name, type, offset, flags, constant);
        Classes[klass].Fields.Add(field);
        return field;
    }

    /// <summary>A method info whose code starts at code; the class's native method array is rebuilt.</summary>
    public static nint AddMethod(nint klass, string name, nint code)
    {
        var method = Block(4 * IntPtr.Size);
        *(nint*)method = code;
        Methods[method] = name;
        var owner = Classes[klass];
        owner.MethodList.Add(method);
        owner.Methods = Block(IntPtr.Size * owner.MethodList.Count);
        for (var i = 0; i < owner.MethodList.Count; i++) ((nint*)owner.Methods)[i] = owner.MethodList[i];
        return method;
    }

    /// <summary>The class the game has for an interop type (0 for none), as Il2CppClassPointerStore keeps it.</summary>
    public static void Bind(Type managed, nint klass) => Bound[managed] = klass;
    public static nint ClassFor(Type managed) => Bound.GetValueOrDefault(managed);

    /// <summary>A zeroed array of the array class: object header, bounds, length, elements.</summary>
    public static nint NewArray(nint arrayClass, int length)
    {
        var array = Block(ArrayData + length * Classes[arrayClass].ElementSize);
        *(nint*)array = arrayClass;
        *(nint*)(array + 3 * IntPtr.Size) = length;
        return array;
    }

    /// <summary>Where an object keeps the field of that name, or the backing field of a property of that name.</summary>
    public static nint FieldAt(nint obj, string name)
    {
        var klass = IL2CPP.il2cpp_object_get_class(obj);
        var field = IL2CPP.il2cpp_class_get_field_from_name(klass, name) is var own and not 0 ? own
            : IL2CPP.il2cpp_class_get_field_from_name(klass, $"<{name}>k__BackingField");
        if (field == 0) throw new MissingFieldException(IL2CPP.il2cpp_class_get_name_(klass), name);
        return obj + (nint)IL2CPP.il2cpp_field_get_offset(field);
    }

    /// <summary>The value of that interop type kept at this address: text and objects by pointer, numbers in place.</summary>
    public static object? Load(Type type, nint at)
    {
        if (type == typeof(string)) return IL2CPP.Il2CppStringToManaged(*(nint*)at);
        if (typeof(Il2CppObjectBase).IsAssignableFrom(type)) return *(nint*)at == 0 ? null : Activator.CreateInstance(type, *(nint*)at);
        if (type.IsEnum) return Enum.ToObject(type, Load(Enum.GetUnderlyingType(type), at)!);
        return System.Type.GetTypeCode(type) switch
        {
            TypeCode.Boolean => (object)(*(byte*)at != 0),
            TypeCode.Int32 => *(int*)at,
            TypeCode.Int64 => *(long*)at,
            TypeCode.Single => *(float*)at,
            TypeCode.Double => *(double*)at,
            _ when type == typeof(nint) => *(nint*)at,
            _ => throw new NotSupportedException(type.Name),
        };
    }

    public static void Store(Type type, nint at, object? value)
    {
        if (type == typeof(string)) *(nint*)at = IL2CPP.ManagedStringToIl2Cpp((string?)value);
        else if (typeof(Il2CppObjectBase).IsAssignableFrom(type)) *(nint*)at = ((Il2CppObjectBase?)value)?.Pointer ?? 0;
        else if (type.IsEnum) Store(Enum.GetUnderlyingType(type), at, Convert.ChangeType(value, Enum.GetUnderlyingType(type)));
        else
            switch (value)
            {
                case bool flag: *(byte*)at = flag ? (byte)1 : (byte)0; break;
                case int whole: *(int*)at = whole; break;
                case long whole: *(long*)at = whole; break;
                case float single: *(float*)at = single; break;
                case double number: *(double*)at = number; break;
                case nint pointer: *(nint*)at = pointer; break;
                default: throw new NotSupportedException(type.Name);
            }
    }
}
