// Stand-in for what GameAssembly holds at run time: the il2cpp images, classes, fields, types and
// method infos that the IL2CPP stand-in answers from. Every handle is a small native block, so
// handles are real, distinct pointers; a method info holds its code pointer at offset zero and a
// class's method list is a native array, as IL2CPP lays them out.
using System.Runtime.InteropServices;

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
}
