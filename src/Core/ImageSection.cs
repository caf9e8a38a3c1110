/*
 * Plain records for image sections and address spans that CodeImage builds and uses to map
 * addresses to file offsets.
 */
using System.Buffers.Binary;

namespace ModManager.Core;

/// <summary>A section of the image, in layout order — whatever it is named.</summary>
public sealed record ImageSection(string Name, uint Rva, uint Size, uint FileOffset, uint FileSize, bool IsCode)
{
    /// <summary>
    /// What can be compared with the copy at hand: the whole section, but never past the
    /// end of the file that describes it.
    /// </summary>
    public uint Compared => Math.Min(Size, FileSize);
}

/// <summary>A span of virtual addresses.</summary>
public readonly record struct ImageRange(uint Rva, uint Size)
{
    /// <summary>
    /// End is exclusive. The range (0x1000, 0x10) covers 0x1000 through 0x100F and ends at 0x1010.
    /// </summary>
    public uint End => Rva + Size;
}
