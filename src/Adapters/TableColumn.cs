using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// One field of a table row: where it sits in the row and how it is read.
/// </summary>
internal sealed record TableColumn(
    TableField Field,
    int Offset,
    CellRead Read,
    int Size = 0
    )
{
    /// <summary>
    /// The list or array shape, for a column read as items.
    /// </summary>
    public ItemsShape? Items { get; init; }
}
