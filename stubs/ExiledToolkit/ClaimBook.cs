// Small working replacement for the ExiledToolkit sibling plug-in: the book of claims the loaded
// mods declare through it (Declare), handed out whole by Claims.All.
namespace ExiledToolkit;

public static class Claims
{
    private static readonly List<object> Declared = new();

    /// <summary>Takes row, field, entry, hook and bytes claims; anything else is refused.</summary>
    public static void Declare(params object[] claims)
    {
        if (claims.FirstOrDefault(claim => claim is not (RowClaim or FieldClaim or EntryClaim or HookClaim or BytesClaim)) is { } other)
            throw new ArgumentException($"not a claim: {other}");
        lock (Declared) Declared.AddRange(claims);
    }

    public static ClaimSet All()
    {
        lock (Declared)
            return new ClaimSet(Declared.OfType<RowClaim>().ToList(), Declared.OfType<FieldClaim>().ToList(),
                Declared.OfType<EntryClaim>().ToList(), Declared.OfType<HookClaim>().ToList(), Declared.OfType<BytesClaim>().ToList());
    }

    internal static void Reset() { lock (Declared) Declared.Clear(); }
}
