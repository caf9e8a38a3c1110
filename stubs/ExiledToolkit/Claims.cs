// Small working replacement for the ExiledToolkit sibling plug-in, which can't be had: the claim
// records that mods declare through it (rows, fields, list entries, native hooks and byte patches).
namespace ExiledToolkit;

/// <summary>A mod's claim on a whole table row.</summary>
public sealed record RowClaim(string Guid, string Table, string Row);

/// <summary>A mod's write of one field; Value is the printed value, a higher Order is written later.</summary>
public sealed record FieldClaim(string Guid, string Table, string Row, string Field, string Value, int Order);

/// <summary>A mod's addition to a list field; a higher Order is applied later.</summary>
public sealed record EntryClaim(string Guid, string Table, string Row, string Field, int Order);

/// <summary>A mod's native hook on a method (the name may carry a parameter list).</summary>
public sealed record HookClaim(string Guid, string Method);

/// <summary>A mod's byte patch inside a method: the half-open range Offset up to Offset + Length.</summary>
public sealed record BytesClaim(string Guid, string Method, int Offset, int Length);

/// <summary>Every claim the loaded mods declared.</summary>
public sealed record ClaimSet(
    IReadOnlyList<RowClaim> Rows,
    IReadOnlyList<FieldClaim> Fields,
    IReadOnlyList<EntryClaim> Entries,
    IReadOnlyList<HookClaim> Hooks,
    IReadOnlyList<BytesClaim> Bytes);
