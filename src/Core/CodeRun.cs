/*
 * A differing run whose End is the first address past it.
 */
namespace ModManager.Core;

/// <summary>A bounded run of executable bytes that differ from pristine.</summary>
public readonly record struct CodeRun(uint Rva, int Length)
{
    public uint End => Rva + (uint)Length;
}
