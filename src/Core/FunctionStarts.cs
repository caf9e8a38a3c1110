/*
 * Maps an address to the start of its function. Of binary-searches the image's sorted function
 * table through the caller's reader, and on a hit RootOf follows chained unwind info from a
 * fragment back to the entry that starts the function. Any short read, indirect entry or overlong
 * chain gives null instead of a guess.
 */
using System;
using System.Buffers.Binary;

namespace ModManager.Core;

/// <summary>
/// Finding which function an address belongs to, using the game's own table.
///
/// A binary carries a table of the functions it was built from, sorted by
/// address, one entry [begin, end, how to unwind it]. From an address, a binary
/// search over that finds the entry without any heuristic.
/// </summary>
public static class FunctionStarts
{
    const int EntrySize = 12;

    const int ChainInfo = 4; // UNWIND_CHAIN_INFO in the chain's first word
    const int Indirect = 1; // unwind info instead of the entry
    const int MostChainLinks = 32; // so bad unwind data cannot loop

    /// <param name="read">Image memory at an offset of the image's own choosing.</param>
    /// <param name="rva">Anywhere inside a function, at any depth.</param>
    public static uint? Of(ImageReader read, ImageRange table, uint rva)
    {
        // Entries are 12 bytes, so the last index is the table size over 12, less one. A table
        // smaller than one entry leaves high at -1, and the loop never runs.
        int low = 0, high = (int)(table.Size / EntrySize) - 1;

        while (low <= high)
        {
            int middle = low + (high - low) / 2;
            var entry = read(table.Rva + (uint)(middle * EntrySize), EntrySize);
            if (entry.Length < EntrySize)
                return null; // table itself is cut off

            var (begin, end, unwind) = Entry(entry);
            // An entry covers begin up to but not including end, so an address equal to end
            // belongs to a later entry.
            if (rva < begin) high = middle - 1;
            else if (rva >= end) low = middle + 1;
            else return RootOf(read, begin, unwind);
        }
        return null;
    }

    /// <summary>
    /// Where the function really starts, past any hot/cold fragments it was
    /// split into.
    /// </summary>
    static uint? RootOf(ImageReader read, uint begin, uint unwind)
    {
        for (int link = 0; link < MostChainLinks; link++)
        {
            if ((unwind & Indirect) != 0) return null; // points at unwind info, not a chain link

            var info = read(unwind, 4);
            if (info.Length < ChainInfo) return null;

            int flags = info[0] >> 3;
            if ((flags & ChainInfo) == 0) return begin; // not fragmented any more

            // The chain's own entry, so the begin it names is a fragment's and
            // the search continues there.
            int count = info[2] + 1 & ~1; // odd counts are padded
            // Byte 2 counts two-byte unwind codes, rounded up to even: a count of 3 becomes 4, so
            // the chained entry sits 4 + 4 * 2 = 12 bytes in.
            var chained = read(unwind + ChainInfo + (uint)(count * 2), EntrySize);
            if (chained.Length < EntrySize) return null;

            (begin, _, unwind) = Entry(chained);
        }
        return null;
    }

    /// <summary>
    /// Reads begin, end and unwind as little-endian words at offsets 0, 4 and 8. Both callers check
    /// for 12 bytes first.
    /// </summary>
    static (uint Begin, uint End, uint Unwind) Entry(ReadOnlySpan<byte> bytes) => (
        BinaryPrimitives.ReadUInt32LittleEndian(bytes),
        BinaryPrimitives.ReadUInt32LittleEndian(bytes[4..]),
        BinaryPrimitives.ReadUInt32LittleEndian(bytes[8..]));
}
