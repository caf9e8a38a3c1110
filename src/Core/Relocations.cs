/*
 * Reads pointer fixups from a PE base relocation table that fall within an address window, keeps
 * them sorted by address, and uses them to avoid cutting a range through a pointer and to rebase
 * copied bytes by a load delta. In must produce the sorted list before SafeEnd and Apply run,
 * because both depend on its binary search.
 */
using System.Buffers.Binary;

namespace ModManager.Core;

/// <summary>
/// One fixup the image needs when it does not load at its preferred address.
/// </summary>
/// <param name="Rva">Where the pointer sits.</param>
/// <param name="Size">8 for a 64-bit pointer, 4 for a 32-bit address.</param>
public readonly record struct Relocation(uint Rva, int Size)
{
    public uint End => Rva + (uint)Size;
}

/// <summary>
/// Reads the image's base relocation table and applies its fixups to copied bytes.
/// </summary>
public static class Relocations
{
    /// <summary>
    /// IMAGE_REL_BASED_DIR64 and IMAGE_REL_BASED_HIGHLOW. Other entry types, including padding, are
    /// ignored.
    /// </summary>
    private const int Dir64 = 10;
    private const int HighLow = 3;

    public static IReadOnlyList<Relocation> In(ReadOnlySpan<byte> table, uint start, uint end)
    {
        var found = new List<Relocation>();
        int at = 0;
        // Each block is a 4 KB page rva and a byte size that includes its 8-byte header, followed
        // by 16-bit entries.
        while (at + 8 <= table.Length)
        {
            uint page = BinaryPrimitives.ReadUInt32LittleEndian(table[at..]);
            int size = BinaryPrimitives.ReadInt32LittleEndian(table[(at + 4)..]);
            // A block that is too small or runs past the table ends parsing, which keeps whatever
            // was already found.
            if (size < 8 || at + size > table.Length)
            {
                break;
            }

            // Whole blocks are skipped when their 4 KB page cannot overlap [start, end).
            if (page + 0x1000 > start && page < end)
            {
                for (int entry = at + 8; entry + 2 <= at + size; entry += 2)
                {
                    ushort value = BinaryPrimitives.ReadUInt16LittleEndian(table[entry..]);
                    int type = value >> 12;
                    // The top 4 bits hold the type and the low 12 bits hold the offset within the
                    // page.
                    uint rva = page + (value & 0xFFFu);
                    if ((type == Dir64 || type == HighLow) && rva >= start && rva < end)
                    {
                        found.Add(new Relocation(rva, type == Dir64 ? 8 : 4));
                    }
                }
            }

            at += size;
        }

        // Sorting is required because FirstAtOrAfter does a binary search.
        found.Sort((a, b) => a.Rva.CompareTo(b.Rva));
        return found;
    }

    /// <summary>
    /// The end a range is cut at: never through a relocation, whose fixup would be cut
    /// off and left pointing at the wrong thing.
    /// </summary>
    public static uint SafeEnd(uint end, IReadOnlyList<Relocation> relocations)
    {
        // Only the last fixup starting before end is checked. With an 8-byte fixup at 0x2000 and
        // end 0x2004, the result is 0x2008.
        int before = FirstAtOrAfter(relocations, end) - 1;
        return before < 0 || relocations[before].End <= end ? end : relocations[before].End;
    }

    public static void Apply(Span<byte> bytes, uint rva, IReadOnlyList<Relocation> relocations, long delta)
    {
        // A zero delta means the image is at its preferred base, so nothing changes.
        if (delta == 0)
        {
            return;
        }

        for (int i = FirstAtOrAfter(relocations, rva); i < relocations.Count; i++)
        {
            Relocation fixup = relocations[i];
            long offset = (long)fixup.Rva - rva;
            // Fixups starting before rva are never touched, and the loop stops at the first fixup
            // that does not fit entirely in bytes.
            if (offset + fixup.Size > bytes.Length)
            {
                break;
            }

            Span<byte> slice = bytes.Slice((int)offset, fixup.Size);
            if (fixup.Size == 8)
            {
                BinaryPrimitives.WriteUInt64LittleEndian(
                    slice, BinaryPrimitives.ReadUInt64LittleEndian(slice) + (ulong)delta);
            }
            else
            {
                // A 4-byte fixup adds only the low 32 bits of delta, wrapping on overflow.
                BinaryPrimitives.WriteUInt32LittleEndian(
                    slice, BinaryPrimitives.ReadUInt32LittleEndian(slice) + (uint)delta);
            }
        }
    }

    /// <summary>The first fixup at or after <paramref name="rva" />, by binary search.</summary>
    private static int FirstAtOrAfter(IReadOnlyList<Relocation> relocations, uint rva)
    {
        int low = 0;
        int high = relocations.Count;
        while (low < high)
        {
            // This narrows to the lowest index whose Rva is at least rva, and returns Count if
            // there is none.
            int middle = low + (high - low) / 2;
            if (relocations[middle].Rva < rva)
            {
                low = middle + 1;
            }
            else
            {
                high = middle;
            }
        }

        return low;
    }
}
