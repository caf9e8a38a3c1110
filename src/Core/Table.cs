/*
 * Records each table's rows when a run starts, as fixed-width 64-bit cells keyed by row identity,
 * and then checks a later sweep against that record one row at a time. TableCopy holds one flat
 * cell array and an index from key to row position. TableDiff looks up each swept row by its key,
 * keeps printed differences field by field, and on Finish reports every recorded row that was
 * never swept as removed. TableValues packs flags, integers and floating point values into cells
 * and turns cells back into text, preferring a field's known names. Fingerprint is an incremental
 * FNV-1a hash over characters, bytes or 64-bit words.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace ModManager.Core;

/// <summary>
/// One column of a table, and what a number in it means. A value in seconds and a
/// toggle that takes 0 or 1 are the same eight bytes; only the kind says which way to
/// print them, and a kind that cannot be printed says that instead of inventing a reading.
/// </summary>
/// <remarks>
/// <see cref="Names"/> holds what the bytes mean when they are a name rather than a
/// number. Without them a reader can only say the integer moved; with them it can say
/// which name it moved to. They are supplied where they are known, because this layer
/// does not know them.
/// </remarks>
public sealed record TableField(string Name, FieldKind Kind)
{
    /// <summary>
    /// Consulted only when the field's kind is Whole; for any other kind the names are ignored when
    /// printing.
    /// </summary>
    public IReadOnlyDictionary<long, string>? Names { get; init; }
}

/// <summary>How to compare a field's bits, and how to print them on their own.</summary>
/// <remarks>
/// The two are not the same decision: a whole number prints on its own as a number, but
/// whether 2 and 3 are the same thing depends on what the file means by it, so it is
/// recorded where that is known (<see cref="TableField.Names"/>) and not guessed here.
/// </remarks>
public enum FieldKind
{
    /// <summary>Eight bytes whose bits mean nothing alone: a pointer, a name's address, a flag spread in a word. Compared, not printed.</summary>
    Other,

    /// <summary>0 or 1. Printed as True/False.</summary>
    Flag,

    /// <summary>A whole number that is every value it holds. Printed plainly, and whether it is a name depends on <see cref="TableField.Names"/>.</summary>
    Whole,

    /// <summary>A 32-bit floating point number, held in the low four bytes. Printed as one.</summary>
    Float,

    /// <summary>A 64-bit floating point number. Printed as one.</summary>
    Double,

    /// <summary>A string's address. Compared and otherwise not printed: an address is not the text.</summary>
    Text,
}

/// <summary>
/// A row's identity: a number, or a text key when the row is named by one. A single typed
/// key keeps a row read by number apart from a row read by name.
/// </summary>
public readonly record struct RowKey(long Number, string? Text)
{
    /// <summary>
    /// Number keys carry a null Text and text keys a Number of 0; equality compares both parts, so
    /// Of(0) and Of("0") are different keys even though both print as "0".
    /// </summary>
    public static RowKey Of(long number) => new(number, null);
    public static RowKey Of(string text) => new(0, text);

    /// <summary>
    /// A number key prints with the invariant culture, so -12 prints as "-12" whatever the current
    /// culture is.
    /// </summary>
    public override string ToString() => Text ?? Number.ToString(CultureInfo.InvariantCulture);
}

/// <summary>
/// A table as it is when a run starts. Every value is held as eight bytes in one flat
/// array, one run of cells per row in the order the fields are given, and found again
/// by the row's key.
/// </summary>
public sealed class TableCopy
{
    /// <summary>
    /// Maps a key to its row position, which is also its index into _keys and, multiplied by the
    /// field count, the start of its cells.
    /// </summary>
    readonly Dictionary<RowKey, int> _indexOf = new();
    readonly List<RowKey> _keys = new();
    /// <summary>
    /// Grows by doubling and can be longer than the rows in use; only the first Count times
    /// Fields.Count cells hold values.
    /// </summary>
    ulong[] _cells = Array.Empty<ulong>();

    public TableCopy(string table, IReadOnlyList<TableField> fields) =>
        (Table, Fields) = (table, fields);

    public string Table { get; }
    public IReadOnlyList<TableField> Fields { get; }
    public int Count => _keys.Count;

    public void Add(RowKey key, ReadOnlySpan<ulong> cells)
    {
        // Both checks run before anything changes, so a rejected row leaves the copy as it was.
        if (cells.Length != Fields.Count)
            throw new ArgumentException($"needs one value per field: {Fields.Count}, not {cells.Length}", nameof(cells));
        if (_indexOf.ContainsKey(key))
            throw new ArgumentException($"row {key} is already in the copy of {Table}", nameof(key));

        int offset = _keys.Count * Fields.Count;
        // Traced with three fields: the first row needs 3 cells and the empty array grows to 3;
        // the second needs 6 and grows to Max(6, 6) = 6; the third needs 9 and grows to Max(9, 12)
        // = 12, leaving room for a fourth row without copying.
        if (offset + cells.Length > _cells.Length)
            Array.Resize(ref _cells, Math.Max(offset + cells.Length, _cells.Length * 2));

        cells.CopyTo(_cells.AsSpan(offset));
        // The row's position is the key count before the key is appended, so it lines up with both
        // _keys and the cell offset used above.
        _indexOf[key] = _keys.Count;
        _keys.Add(key);
    }

    internal bool TryFind(RowKey key, out int index) => _indexOf.TryGetValue(key, out index);
    internal RowKey KeyAt(int index) => _keys[index];
    /// <summary>
    /// Reads the array as it is now; an Add that resizes replaces the array, and a span taken
    /// earlier still reads the old one.
    /// </summary>
    internal ReadOnlySpan<ulong> CellsAt(int index) => _cells.AsSpan(index * Fields.Count, Fields.Count);
}

/// <summary>One row or value that differs from the measured one.</summary>
public abstract record TableChange(string Table, string Row)
{
    /// <summary>
    /// Was and Now come from TableValues.Show, which gives null for Text and Other fields, so such
    /// a change names the field without printing either side.
    /// </summary>
    public sealed record ValueChanged(string Table, string Row, string Field, string Was, string Now)
        : TableChange(Table, Row);

    public sealed record RowAdded(string Table, string Row) : TableChange(Table, Row);

    public sealed record RowRemoved(string Table, string Row) : TableChange(Table, Row);
}

/// <summary>
/// Compares what a sweep found with the copy taken at start. Rows are matched by
/// identity, because an order is not a value: the same table loaded twice can
/// enumerate in either order, and reading the second against the first position by
/// position would report changes that did not happen.
/// </summary>
public sealed class TableDiff
{
    readonly TableCopy _before;
    /// <summary>
    /// Parallels the copy's row positions; a row marked true here is not reported as removed by
    /// Finish.
    /// </summary>
    readonly bool[] _isSeen;
    readonly List<TableChange> _changes = new();

    /// <summary>
    /// The seen flags are sized from the copy's count at this moment, so the copy is filled before
    /// the diff is built.
    /// </summary>
    public TableDiff(TableCopy before) => (_before, _isSeen) = (before, new bool[before.Count]);

    /// <remarks>
    /// The cells are not stored: every one is compared against the copy as it arrives, and
    /// only the differences are kept, already printed.
    /// </remarks>
    public void Row(RowKey key, ReadOnlySpan<ulong> cells)
    {
        if (cells.Length != _before.Fields.Count)
            throw new ArgumentException($"needs one value per field: {_before.Fields.Count}, not {cells.Length}", nameof(cells));

        // An unknown key is reported as added, without its values, and marks no row as seen.
        if (!_before.TryFind(key, out int index))
        {
            _changes.Add(new TableChange.RowAdded(_before.Table, key.ToString()));
            return;
        }

        // A key sent twice is compared twice against the same recorded cells, and any difference
        // is reported each time.
        _isSeen[index] = true;

        ReadOnlySpan<ulong> previous = _before.CellsAt(index);
        // Compares raw bits, and only differing cells are kept, so a row whose cells all match
        // adds nothing.
        for (int field = 0; field < cells.Length; field++)
            if (previous[field] != cells[field])
            {
                TableField f = _before.Fields[field];
                _changes.Add(new TableChange.ValueChanged(
                    _before.Table, key.ToString(), f.Name,
                    TableValues.Show(f, previous[field]), TableValues.Show(f, cells[field])));
            }
    }

    /// <summary>The changes found, with every row of the copy that was not seen reported as removed.</summary>
    public IReadOnlyList<TableChange> Finish()
    {
        // Removed rows come after all changes found by Row, in the order they were added to the
        // copy.
        for (int i = 0; i < _isSeen.Length; i++)
            if (!_isSeen[i])
                _changes.Add(new TableChange.RowRemoved(_before.Table, _before.KeyAt(i).ToString()));
        return _changes;
    }
}

/// <summary>
/// What a run showed afterwards: how many tables and rows were read, the changes found,
/// and the current reading of each table, row and field.
/// </summary>
public sealed record TableReading(
    int Tables, int Rows,
    IReadOnlyList<TableChange> Changes,
    IReadOnlyDictionary<(string Table, string Element, string Field), string> Current);

/// <summary>
/// Converts typed values into the 64-bit cells that copies store, and prints cells back as text.
/// </summary>
public static class TableValues
{
    /// <summary>
    /// Stores true as 1; Show prints any nonzero Flag cell as True, not only 1.
    /// </summary>
    public static ulong OfFlag(bool value) => value ? 1UL : 0UL;
    /// <summary>
    /// Reinterprets the bits, so -5 is stored as 0xFFFFFFFFFFFFFFFB and Show for Whole casts it
    /// back to -5.
    /// </summary>
    public static ulong OfWhole(long value) => unchecked((ulong)value);
    /// <summary>
    /// The uint cast keeps the high four bytes zero: -1f has bits 0xBF800000 and is stored as
    /// 0x00000000BF800000 rather than sign-extended, and Show for Float reads only those low four
    /// bytes.
    /// </summary>
    public static ulong OfFloat(float value) => unchecked((uint)BitConverter.SingleToInt32Bits(value));
    public static ulong OfDouble(double value) => unchecked((ulong)BitConverter.DoubleToInt64Bits(value));

    /// <summary>
    /// What a field's bits mean on their own, or null when the bits alone do not say
    /// anything printable.
    /// </summary>
    public static string? Show(FieldKind kind, ulong bits) => kind switch
    {
        FieldKind.Flag => (bits != 0).ToString(CultureInfo.InvariantCulture),
        FieldKind.Whole => ((long)bits).ToString(CultureInfo.InvariantCulture),
        FieldKind.Float => BitConverter.Int32BitsToSingle(unchecked((int)(uint)bits)).ToString(CultureInfo.InvariantCulture),
        FieldKind.Double => BitConverter.Int64BitsToDouble(unchecked((long)bits)).ToString(CultureInfo.InvariantCulture),
        FieldKind.Text or FieldKind.Other => null,
        _ => throw new ArgumentOutOfRangeException(nameof(kind), kind, null),
    };

    /// <summary>The field's own reading: its name when its names are known, else its bits by kind.</summary>
    public static string? Show(TableField field, ulong bits) => NameOf(field, bits) ?? Show(field.Kind, bits);

    /// <summary>
    /// A field with names gives the name of its value, or null when the value has none.
    /// A field without names comes back as Show by its kind.
    /// </summary>
    public static string? AsReported(TableField field, ulong bits) =>
        field.Names != null ? NameOf(field, bits) : Show(field.Kind, bits);

    /// <summary>
    /// Traced with Names {1: "Red"} on a Whole field: bits 1 give "Red"; bits 2 give null here, so
    /// Show falls back and prints "2" while AsReported returns null.
    /// </summary>
    static string? NameOf(TableField field, ulong bits) =>
        field.Kind == FieldKind.Whole && field.Names != null && field.Names.TryGetValue((long)bits, out var name)
            ? name : null;
}

/// <summary>
/// A 64-bit FNV-1a over the values added, fed a byte at a time, low byte first.
/// </summary>
public struct Fingerprint
{
    /// <summary>
    /// The 64-bit FNV-1a offset basis and prime.
    /// </summary>
    const ulong Start = 14695981039346656037;
    const ulong Prime = 1099511628211;

    ulong _hash;
    /// <summary>
    /// A default struct has _hash 0, so this flag makes Value begin from Start; with nothing added,
    /// Value is Start, which is what Of returns for an empty span.
    /// </summary>
    bool _isStarted;

    public ulong Value => _isStarted ? _hash : Start;

    /// <summary>
    /// Same as a fresh Fingerprint after one Add; Of("A") differs from Of of the single byte 0x41,
    /// because each character feeds two bytes.
    /// </summary>
    public static ulong Of(ReadOnlySpan<char> text)
    {
        var fingerprint = new Fingerprint();
        fingerprint.Add(text);
        return fingerprint.Value;
    }

    public static ulong Of(ReadOnlySpan<byte> bytes)
    {
        var fingerprint = new Fingerprint();
        fingerprint.Add(bytes);
        return fingerprint.Value;
    }

    /// <summary>Each character as its two UTF-16 bytes; digest what the string holds, not an encoding of it.</summary>
    public void Add(ReadOnlySpan<char> text)
    {
        // Each UTF-16 unit goes low byte first, so 'A' is fed as 0x41 and then 0x00.
        foreach (var unit in text)
            Add(unit, 2);
    }

    /// <remarks>Bytes digested as they are, one at a time.</remarks>
    public void Add(ReadOnlySpan<byte> bytes)
    {
        foreach (var value in bytes)
            Add(value, 1);
    }

    /// <summary>
    /// Feeds all eight bytes low first, so Add(1) digests 0x01 followed by seven 0x00 bytes.
    /// </summary>
    public void Add(ulong value) => Add(value, 8);

    void Add(ulong value, int bytes)
    {
        // Continues from Value so that the first Add starts from Start; each byte is XORed in
        // before the multiply, the FNV-1a order, and the product wraps modulo 2^64.
        var hash = Value;
        for (int i = 0; i < bytes; i++)
            hash = (hash ^ ((value >> (8 * i)) & 0xFF)) * Prime;

        _hash = hash;
        _isStarted = true;
    }
}
