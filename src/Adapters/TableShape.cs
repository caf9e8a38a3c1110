/*
 * Describes how to read one game table out of a compiled IL2CPP dictionary. It holds the offsets
 * of the dictionary, its entries array and count, and each entry's key and value. It also holds
 * the row class that values must belong to, and IsRow checks a value against that class.
 */
namespace ModManager.Adapters;

using System.Collections.Generic;
using System.Linq;
using Il2CppInterop.Runtime;

// The parts of the compiled game a table's values are read through, whichever name the IL2CPP
// converter gave each one of them: the dictionary's own class, where it stores its entries and
// counts in those, the generic element array those entries are in, and each entry's own fields
internal sealed class TableShape
{
    private readonly nint _dictionaryClass;
    private readonly int _entriesAt;
    private readonly int _countAt;
    private readonly ArrayCheck _entries;
    // A row's class has to be the expected row class or one derived from it; the first derived
    // class found is remembered
    private readonly nint _rowClass;
    private nint _rowSubclass;

    public TableShape(string table, int dictionaryAt, nint dictionaryClass, int entriesAt,
        int countAt, ArrayCheck entries, int keyAt, int valueAt, bool isTextKey, nint rowClass,
        IReadOnlyList<TableColumn> columns)
    {
        Table = table;
        DictionaryAt = dictionaryAt;
        _dictionaryClass = dictionaryClass;
        _entriesAt = entriesAt;
        _countAt = countAt;
        _entries = entries;
        KeyAt = keyAt;
        ValueAt = valueAt;
        IsTextKey = isTextKey;
        _rowClass = rowClass;
        Columns = columns;
        // Fields follows Columns one for one, in the same order.
        Fields = columns.Select(column => column.Field).ToList();
    }

    public string Table { get; }
    public int DictionaryAt { get; }
    public nint DictionaryClass => _dictionaryClass;
    public int EntriesAt => _entriesAt;
    public int CountAt => _countAt;
    /// <summary>
    /// Comes from the entries array's element size, which is zero when that array class was zero.
    /// </summary>
    public int EntrySize => _entries.ElementSize;
    public int KeyAt { get; }
    public int ValueAt { get; }
    public bool IsTextKey { get; }
    public IReadOnlyList<TableColumn> Columns { get; }
    public IReadOnlyList<Core.TableField> Fields { get; }

    public unsafe bool IsRow(nint row)
    {
        // Ancestry as well as equality: a row on a derived class is a row too
        var rowClass = *(nint*)row;
        if (rowClass == _rowClass || rowClass == _rowSubclass) return true;
        if (!IL2CPP.il2cpp_class_is_assignable_from(_rowClass, rowClass)) return false;
        // Only one derived class is cached; a second, different one is still accepted but goes
        // through the ancestry check on every call.
        _rowSubclass = rowClass;
        return true;
    }
}
