/*
 * The other half of TableMemory: finds the game's tables on the config class (Learn), works out a
 * row class's columns and an enum's names, and reads a table's rows out of memory (Read) into
 * 64-bit cells: whole numbers, flags and floats as their values, text by a fingerprint of its
 * characters, raw bytes and item lists by a fingerprint of what they hold, and other references by
 * their address. A dictionary, entry or row that is not laid out as the shape says ends the read
 * with null.
 */
using System.Globalization;
using Il2CppInterop.Runtime;
using ModManager.Core;

namespace ModManager.Adapters;

internal static partial class TableMemory
{
    /// <summary>
    /// The tables the config class holds: every instance field named like a table, on the class
    /// and its parents, whose shape can be read. A field that cannot be read is logged and left out.
    /// </summary>
    public static IReadOnlyList<TableShape> Learn(IntPtr configClass, Action<string> log)
    {
        var shapes = new List<TableShape>();
        for (var klass = configClass; klass != IntPtr.Zero; klass = IL2CPP.il2cpp_class_get_parent(klass))
        {
            foreach (var field in FieldsOf(klass))
            {
                var name = IL2CPP.il2cpp_field_get_name_(field) ?? "";
                if (IsShared(field) || !TableField.IsMatch(name)) continue;
                var (shape, reason) = ShapeOf(field);
                if (shape is null) log($"left out the game's table {name}: {reason}");
                else shapes.Add(shape);
            }
        }
        return shapes;
    }

    /// <summary>
    /// Hands every live row of the table to the sink and gives the number of rows, or null when the
    /// table is not laid out as the shape says. A missing dictionary has no rows.
    /// </summary>
    public static unsafe int? Read(TableShape shape, IntPtr config, RowSink sink)
    {
        var dictionary = *(IntPtr*)(config + shape.DictionaryAt);
        if (dictionary == IntPtr.Zero) return 0;
        if (*(IntPtr*)dictionary != shape.DictionaryClass) return null;
        var entries = *(IntPtr*)(dictionary + shape.EntriesAt);
        var count = *(int*)(dictionary + shape.CountAt);
        if (count == 0) return 0;
        if (entries == IntPtr.Zero || count < 0 || IL2CPP.il2cpp_array_length(entries) < (uint)count) return null;

        var cells = new ulong[shape.Columns.Count];
        var rows = 0;
        for (var index = 0; index < count; index++)
        {
            var entry = entries + ArrayData + index * shape.EntrySize;
            // A negative hash code marks a free entry.
            if (*(int*)entry < 0) continue;
            var key = shape.IsTextKey
                ? RowKey.Of(new string(Chars(*(IntPtr*)(entry + shape.KeyAt))))
                : RowKey.Of(*(int*)(entry + shape.KeyAt));
            var row = *(IntPtr*)(entry + shape.ValueAt);
            if (row == IntPtr.Zero || !shape.IsRow(row)) return null;
            for (var column = 0; column < cells.Length; column++) cells[column] = Cell(row, shape.Columns[column]);
            sink(key, row, cells);
            rows++;
        }
        return rows;
    }

    /// <summary>
    /// What a claimed field holds now, printed the way a claim writes it: the text itself for a
    /// text field, else the cell by its field (an enum by its name).
    /// </summary>
    public static unsafe string ReportedValue(IntPtr row, TableColumn column, ulong cell) =>
        column.Read == CellRead.Text
            ? new string(Chars(*(IntPtr*)(row + column.Offset)))
            : TableValues.Show(column.Field, cell) ?? cell.ToString(CultureInfo.InvariantCulture);

    /// <summary>
    /// A row class's instance fields as columns, the parents' first, named without the compiler's
    /// backing-field dressing, less the fields the game sets itself.
    /// </summary>
    private static IReadOnlyList<TableColumn> ColumnsOf(string className, IntPtr rowClass)
    {
        var chain = new List<IntPtr>();
        for (var klass = rowClass; klass != IntPtr.Zero && !IsObjectClass(klass); klass = IL2CPP.il2cpp_class_get_parent(klass))
            chain.Insert(0, klass);
        var columns = new List<TableColumn>();
        foreach (var field in chain.SelectMany(FieldsOf))
        {
            if (IsShared(field)) continue;
            var name = IL2CPP.il2cpp_field_get_name_(field) ?? "";
            if (BackingField.Match(name) is { Success: true } backing) name = backing.Groups[1].Value;
            if (SetByTheGame.Contains((className, name))) continue;
            columns.Add(ColumnOf(name, (int)IL2CPP.il2cpp_field_get_offset(field), IL2CPP.il2cpp_field_get_type(field)));
        }
        return columns;
    }

    /// <summary>An enum's values by number, read at the width its columns are read with.</summary>
    private static unsafe IReadOnlyDictionary<long, string> NamesOf(IntPtr enumClass, CellRead read)
    {
        var names = new Dictionary<long, string>();
        foreach (var field in FieldsOf(enumClass))
        {
            if ((IL2CPP.il2cpp_field_get_flags(field) & (StaticField | LiteralField)) != (StaticField | LiteralField)) continue;
            long value = 0;
            IL2CPP.il2cpp_field_static_get_value(field, &value);
            // The first name of a value wins, as Enum.ToString gives it.
            names.TryAdd(Whole(read, (IntPtr)(&value)), IL2CPP.il2cpp_field_get_name_(field) ?? "");
        }
        return names;
    }

    /// <summary>A game string's characters, at most MaxTextLength of them.</summary>
    private static unsafe ReadOnlySpan<char> Chars(IntPtr il2cppString) =>
        il2cppString == IntPtr.Zero
            ? ReadOnlySpan<char>.Empty
            : new ReadOnlySpan<char>(IL2CPP.il2cpp_string_chars(il2cppString),
                Math.Clamp(IL2CPP.il2cpp_string_length(il2cppString), 0, MaxTextLength));

    /// <summary>Where an array's elements start: after its object header, bounds and length.</summary>
    private static readonly int ArrayData = 4 * IntPtr.Size;

    private static unsafe ulong Cell(IntPtr row, TableColumn column)
    {
        var at = row + column.Offset;
        return column.Read switch
        {
            CellRead.Flag => TableValues.OfFlag(*(byte*)at != 0),
            CellRead.Float => TableValues.OfFloat(*(float*)at),
            CellRead.Double => TableValues.OfDouble(*(double*)at),
            CellRead.Text => TextPrint(*(IntPtr*)at),
            CellRead.Bytes => Fingerprint.Of(new ReadOnlySpan<byte>((void*)at, column.Size)),
            CellRead.Items => ItemsPrint(*(IntPtr*)at, column.Items!),
            CellRead.Pointer => AddressOf(*(IntPtr*)at),
            _ => TableValues.OfWhole(Whole(column.Read, at)),
        };
    }

    /// <summary>
    /// A fingerprint of a list's or an array's items, their count first; a null list gives 0. A
    /// list is read through its backing array, up to its size.
    /// </summary>
    private static unsafe ulong ItemsPrint(IntPtr value, ItemsShape items)
    {
        if (value == IntPtr.Zero) return 0;
        var array = items.ListClass == IntPtr.Zero ? value : *(IntPtr*)(value + items.ItemsAt);
        var count = items.ListClass == IntPtr.Zero ? (int)IL2CPP.il2cpp_array_length(value) : *(int*)(value + items.SizeAt);
        if (array == IntPtr.Zero) count = 0;
        var print = new Fingerprint();
        print.Add((ulong)count);
        for (var index = 0; index < count; index++)
        {
            var at = array + ArrayData + index * items.Array.ElementSize;
            if (items.Item == CellRead.Bytes) print.Add(new ReadOnlySpan<byte>((void*)at, items.Array.ElementSize));
            else print.Add(items.Item == CellRead.Text ? TextPrint(*(IntPtr*)at) : AddressOf(*(IntPtr*)at));
        }
        return print.Value;
    }

    private static IEnumerable<IntPtr> FieldsOf(IntPtr klass)
    {
        var fields = new List<IntPtr>();
        IntPtr iter = IntPtr.Zero;
        for (IntPtr field; (field = IL2CPP.il2cpp_class_get_fields(klass, ref iter)) != IntPtr.Zero;) fields.Add(field);
        return fields;
    }

    /// <summary>Static and constant fields belong to no one row or table object.</summary>
    private static bool IsShared(IntPtr field) => (IL2CPP.il2cpp_field_get_flags(field) & (StaticField | LiteralField)) != 0;
}
