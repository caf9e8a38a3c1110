/*
 * Reads the game's config tables straight out of IL2CPP memory by asking the runtime for classes,
 * fields, type codes and offsets. ShapeOf starts from a field that holds a Dictionary. It walks to
 * the entries array and to that array element's hashCode, key and value fields, and builds a
 * TableShape with offsets measured inside one entry. ColumnOf chooses a CellRead for each row
 * field from its declared IL2CPP type code, while ListOf and ArrayOf describe lists and arrays
 * whose items must be walked. The small helpers turn a zero pointer into zero or -1, so a failed
 * lookup anywhere in a chain ends in a refusal or a plain pointer read rather than a runtime call
 * on nothing.
 */
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Il2CppInterop.Runtime;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// Reads a game's config tables out of the running game.
///
/// Every offset here comes from IL2CPP's own field table, so the numbers are
/// the ones the game itself reads with.
/// </summary>
internal static partial class TableMemory
{
    private const int StaticField = 16;
    private const int LiteralField = 64;
    private const int MaxTextLength = 1048576;

    /// <summary>
    /// The IL2CPP type codes this file reads.
    /// </summary>
    private static class Il2CppCode
    {
        /// <summary>
        /// These are the element type codes of ECMA-335 metadata, as returned by
        /// il2cpp_type_get_type.
        /// </summary>
        public const int Boolean = 0x02;
        public const int Char = 0x03;
        public const int SByte = 0x04;
        public const int Byte = 0x05;
        public const int Int16 = 0x06;
        public const int UInt16 = 0x07;
        public const int Int32 = 0x08;
        public const int UInt32 = 0x09;
        public const int Int64 = 0x0A;
        public const int UInt64 = 0x0B;
        public const int Single = 0x0C;
        public const int Double = 0x0D;
        public const int String = 0x0E;
        public const int ValueType = 0x11;
        public const int Class = 0x12;
        public const int GenericInstance = 0x15;
        public const int IntPtr = 0x18;
        public const int UIntPtr = 0x19;
        public const int Array = 0x1D;
    }

    /// <summary>
    /// Fields the game sets itself rather than taking from the table.
    /// </summary>
    private static readonly HashSet<(string TableClass, string Member)> SetByTheGame =
    [
        ("Config_Item", "Icon"),
        ("Config_Item", "WebIcon"),
        ("Config_Item", "ItemDes2"),
        ("Config_Action", "WebIcon"),
    ];

    /// <summary>
    /// Matches names that start with "_Config_" and end with "_Dict", such as "_Config_Item_Dict".
    /// </summary>
    private static readonly Regex TableField = new("^_Config_.+_Dict$", RegexOptions.CultureInvariant);
    /// <summary>
    /// Group 1 captures the text between the angle brackets, so "&lt;Icon&gt;k__BackingField" gives
    /// "Icon".
    /// </summary>
    private static readonly Regex BackingField = new("^<(.+)>k__BackingField$", RegexOptions.CultureInvariant);

    /// <summary>
    /// Receives each row's key, the row object's address and the row's cells as 64-bit values.
    /// </summary>
    public delegate void RowSink(
        RowKey key,
        IntPtr row,
        ReadOnlySpan<ulong> cells);

    /// <summary>
    /// The table's element shape, named and located once, or the cause of
    /// refusing it. The reason is empty when the shape was found.
    /// </summary>
    private static (TableShape? Shape, string? Reason) ShapeOf(IntPtr field)
    {
        // The field's type must resolve to a class named Dictionary`2. A zero type gives a zero
        // class and ends in the same refusal.
        var klass = ClassOf(IL2CPP.il2cpp_field_get_type(field));
        if (klass == IntPtr.Zero
            || IL2CPP.il2cpp_class_get_name_(klass) != "Dictionary`2")
        {
            return (null, "not a Dictionary");
        }

        // The dictionary's private entry array and live count are found by name, so a dictionary
        // class without them is refused.
        var entriesField = IL2CPP.il2cpp_class_get_field_from_name(klass, "_entries");
        var countField = IL2CPP.il2cpp_class_get_field_from_name(klass, "_count");
        if (entriesField == IntPtr.Zero || countField == IntPtr.Zero)
        {
            return (null, "no _entries or _count");
        }

        // FieldOf returns zero for a zero element class, so a missing element class ends in the
        // refusal below rather than a runtime call.
        var items = new ArrayCheck(ClassOf(IL2CPP.il2cpp_field_get_type(entriesField)));
        var element = items.ElementClass;
        var hashField = FieldOf(element, "hashCode");
        var keyField = FieldOf(element, "key");
        var valueField = FieldOf(element, "value");
        if (hashField == IntPtr.Zero || keyField == IntPtr.Zero
            || valueField == IntPtr.Zero)
        {
            return (null, "an entry without hashCode, key or value");
        }

        // Key and value offsets are taken relative to hashCode, giving positions inside one entry.
        // For example, hashCode at 16, key at 24 and value at 32 give keyAt 8 and valueAt 16.
        var hashAt = (int)IL2CPP.il2cpp_field_get_offset(hashField);
        var keyAt = (int)IL2CPP.il2cpp_field_get_offset(keyField) - hashAt;
        var valueAt = (int)IL2CPP.il2cpp_field_get_offset(valueField) - hashAt;
        var keyCode = TypeCode(IL2CPP.il2cpp_field_get_type(keyField));
        var row = IL2CPP.il2cpp_field_get_type(valueField);

        switch (keyCode)
        {
            // Only Int32 and string keys pass, and the value must be a reference so that it can be
            // read as one pointer.
            case Il2CppCode.Int32 or Il2CppCode.String:
                {
                    if (TypeCode(row) != Il2CppCode.Class)
                    {
                        return (null, "rows that are not objects");
                    }

                    // Key and value must both lie after hashCode, and a pointer-wide value must
                    // end inside the element. With 8-byte pointers and valueAt 16, the element
                    // needs at least 24 bytes.
                    if (keyAt <= 0 || valueAt <= 0
                        || valueAt + IntPtr.Size > items.ElementSize)
                    {
                        return (null, "an entry of an unexpected size");
                    }

                    var rowClass = ClassOf(row);
                    // A null name counts as empty and is refused.
                    var className = IL2CPP.il2cpp_class_get_name_(rowClass) ?? "";
                    if (className.Length == 0)
                    {
                        return (null, "a row class with no name");
                    }

                    // The columns are worked out once, from the row class, and kept alongside the
                    // dictionary's own offset, the _entries and _count offsets, and whether the
                    // keys are text.
                    return (new TableShape(
                        className,
                        (int)IL2CPP.il2cpp_field_get_offset(field),
                        klass,
                        (int)IL2CPP.il2cpp_field_get_offset(entriesField),
                        (int)IL2CPP.il2cpp_field_get_offset(countField),
                        items,
                        keyAt,
                        valueAt,
                        keyCode == Il2CppCode.String,
                        rowClass,
                        ColumnsOf(className, rowClass)),
                        "");
                }
            default:
                // Any other key code, including -1 for a missing type, is refused.
                return (null, "keyed by neither a number nor text");
        }
    }

    /// <summary>
    /// How one field is read, by the type the game declared for it.
    /// </summary>
    private static TableColumn ColumnOf(string name, int offset, IntPtr type)
    {
        var code = TypeCode(type);
        switch (code)
        {
            case Il2CppCode.ValueType:
                {
                    var klass = ClassOf(type);

                    // For an enum, the whole-number read is chosen from the code of the enum's
                    // underlying type.
                    if (IL2CPP.il2cpp_class_is_enum(klass))
                    {
                        // An enum reads as its underlying whole number.
                        var enumRead = WholeRead(TypeCode(IL2CPP.il2cpp_class_enum_basetype(klass)));

                        // If the underlying type is not a whole number, the enum falls back to raw
                        // bytes of its value size.
                        if (enumRead is not { } read)
                        {
                            return new TableColumn(
                                new TableField(name, FieldKind.Other),
                                offset,
                                CellRead.Bytes,
                                SizeOf(klass));
                        }

                        // NamesOf gets the same read width, so the enum's names line up with the
                        // values read.
                        return new TableColumn(
                            new TableField(name, FieldKind.Whole)
                            {
                                Names = NamesOf(klass, read),
                            },
                            offset,
                            read,
                            0);
                    }

                    // Any other struct is copied as raw bytes of its value size. SizeOf gives 0
                    // for a zero class.
                    return new TableColumn(
                        new TableField(name, FieldKind.Other),
                        offset,
                        CellRead.Bytes,
                        SizeOf(klass));
                }

            case Il2CppCode.GenericInstance:
                {
                    var klass = ClassOf(type);

                    // A generic struct is copied as raw bytes, just like a plain struct.
                    if (IL2CPP.il2cpp_class_is_valuetype(klass))
                    {
                        return new TableColumn(
                            new TableField(name, FieldKind.Other),
                            offset,
                            CellRead.Bytes,
                            SizeOf(klass));
                    }

                    // A List`1 is read through its backing array. If ListOf cannot find that
                    // shape, control breaks out to the pointer read below.
                    if (IL2CPP.il2cpp_class_get_name_(klass) == "List`1"
                        && ListOf(klass) is { } list)
                    {
                        return new TableColumn(
                            new TableField(name, FieldKind.Other),
                            offset,
                            CellRead.Items,
                            0)
                        {
                            Items = list,
                        };
                    }

                    // A reference generic that is not a readable list ends up here. WholeRead
                    // returns null for GenericInstance, so it becomes an Other column read as a
                    // pointer.
                    break;
                }

            case Il2CppCode.Array:
                // An array whose element shape cannot be read breaks out the same way and is read
                // as a pointer.
                if (ArrayOf(ClassOf(type)) is { } array)
                {
                    return new TableColumn(
                        new TableField(name, FieldKind.Other),
                        offset,
                        CellRead.Items,
                        0)
                    {
                        Items = array,
                    };
                }

                break;

            // Flags, floats, doubles and strings each have their own read, and strings become Text
            // columns.
            case Il2CppCode.Boolean:
                return new TableColumn(new TableField(name, FieldKind.Flag), offset, CellRead.Flag, 0);

            case Il2CppCode.Single:
                return new TableColumn(new TableField(name, FieldKind.Float), offset, CellRead.Float, 0);

            case Il2CppCode.Double:
                return new TableColumn(new TableField(name, FieldKind.Double), offset, CellRead.Double, 0);

            case Il2CppCode.String:
                return new TableColumn(new TableField(name, FieldKind.Text), offset, CellRead.Text, 0);
        }

        // All other codes land here. Whole numbers, Char among them, become Whole columns;
        // anything else, such as Class or -1, is Other and read as a pointer.
        if (WholeRead(code) is not { } wholeRead)
        {
            return new TableColumn(new TableField(name, FieldKind.Other), offset, CellRead.Pointer, 0);
        }

        return new TableColumn(new TableField(name, FieldKind.Whole), offset, wholeRead, 0);
    }

    /// <summary>
    /// How a whole-number type code is read, or null when the code is not a
    /// whole number. Pointer-sized values read as 64 bits.
    /// </summary>
    private static CellRead? WholeRead(int code)
        => code switch
        {
            Il2CppCode.SByte => CellRead.Int8,
            Il2CppCode.Byte => CellRead.UInt8,
            Il2CppCode.Int16 => CellRead.Int16,
            Il2CppCode.UInt16 or Il2CppCode.Char => CellRead.UInt16,
            Il2CppCode.Int32 => CellRead.Int32,
            Il2CppCode.UInt32 => CellRead.UInt32,
            Il2CppCode.Int64 or Il2CppCode.UInt64
                or Il2CppCode.IntPtr or Il2CppCode.UIntPtr => CellRead.Int64,
            _ => null,
        };

    /// <summary>
    /// The shape of a <c>List&lt;T&gt;</c>'s backing array, with where the
    /// list keeps the array and its size, or null when it cannot be read.
    /// </summary>
    private static ItemsShape? ListOf(IntPtr listClass)
    {
        // A list is readable only when it has both a _items array and a _size count.
        var items = IL2CPP.il2cpp_class_get_field_from_name(listClass, "_items");
        var size = IL2CPP.il2cpp_class_get_field_from_name(listClass, "_size");
        if (items == IntPtr.Zero || size == IntPtr.Zero)
        {
            return null;
        }

        var at = (int)IL2CPP.il2cpp_field_get_offset(items);
        var countAt = (int)IL2CPP.il2cpp_field_get_offset(size);
        var shape = ArrayOf(ClassOf(IL2CPP.il2cpp_field_get_type(items)));
        // A zero offset for either field is refused, along with an array shape that cannot be
        // read.
        if (at <= 0 || countAt <= 0 || shape == null)
        {
            return null;
        }

        // The list's class and offsets are added on top of the array's shape, so one ItemsShape
        // describes both the list and its backing array.
        return shape with { ListClass = listClass, ItemsAt = at, SizeAt = countAt };
    }

    /// <summary>
    /// The element class and size of an array class, and how each element is
    /// read, or null when it cannot be read.
    /// </summary>
    private static ItemsShape? ArrayOf(IntPtr arrayClass)
    {
        if (arrayClass == IntPtr.Zero)
        {
            return null;
        }

        // The element class and size come from ArrayCheck, and a missing class or a size of zero
        // or less is refused.
        var array = new ArrayCheck(arrayClass);
        if (array.ElementClass == IntPtr.Zero || array.ElementSize <= 0)
        {
            return null;
        }

        // Value-type elements are copied as raw bytes, string elements are read as text, and any
        // other reference element is read as a pointer.
        var elementRead =
            IL2CPP.il2cpp_class_is_valuetype(array.ElementClass)
                ? CellRead.Bytes
                : TypeCode(IL2CPP.il2cpp_class_get_type(array.ElementClass)) == Il2CppCode.String
                    ? CellRead.Text
                    : CellRead.Pointer;

        return new ItemsShape(array, elementRead);
    }

    /// <summary>
    /// The value under one of <see cref="WholeRead"/>'s widths, sign-extended
    /// where the width is signed.
    /// </summary>
    private static unsafe long Whole(CellRead read, IntPtr at)
        => read switch
        {
            CellRead.Int8 => *(sbyte*)at,
            CellRead.UInt8 => *(byte*)at,
            CellRead.Int16 => *(short*)at,
            CellRead.UInt16 => *(ushort*)at,
            CellRead.Int32 => *(int*)at,
            CellRead.UInt32 => *(uint*)at,
            _ => *(long*)at,
        };

    /// <summary>
    /// The fingerprint of the game's string at this address; a null string
    /// gives 0.
    /// </summary>
    private static ulong TextPrint(IntPtr text)
        => text == IntPtr.Zero ? 0 : Fingerprint.Of(Chars(text));

    /// <summary>
    /// An object's address as a number.
    /// </summary>
    private static ulong AddressOf(IntPtr value) => (ulong)value;

    /// <summary>
    /// A zero class gives a zero field without a runtime call, so lookup chains fail quietly.
    /// </summary>
    private static IntPtr FieldOf(IntPtr klass, string name)
        => klass == IntPtr.Zero
            ? IntPtr.Zero
            : IL2CPP.il2cpp_class_get_field_from_name(klass, name);

    /// <summary>
    /// A zero type gives a zero class, so callers that test a class for zero also catch a missing
    /// type.
    /// </summary>
    private static IntPtr ClassOf(IntPtr type)
        => type == IntPtr.Zero
            ? IntPtr.Zero
            : IL2CPP.il2cpp_class_from_type(type);

    /// <summary>
    /// The IL2CPP type code, or -1 for no type.
    /// </summary>
    private static int TypeCode(IntPtr type)
        => type == IntPtr.Zero
            ? -1
            : IL2CPP.il2cpp_type_get_type(type);

    private static int SizeOf(IntPtr valueClass)
    {
        // The alignment is filled in by the runtime but not used. A negative size is clamped to 0.
        uint align = 0;
        return valueClass == IntPtr.Zero
            ? 0
            : Math.Max(0, IL2CPP.il2cpp_class_value_size(valueClass, ref align));
    }

    /// <summary>
    /// True for a class with no parent, that is, the root of the class hierarchy.
    /// </summary>
    private static bool IsObjectClass(IntPtr klass)
        => IL2CPP.il2cpp_class_get_parent(klass) == IntPtr.Zero;
}
