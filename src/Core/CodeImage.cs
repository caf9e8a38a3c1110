/*
 * Parses a 64-bit PE image's headers from a byte buffer into its base, timestamp, size, sections
 * and two data-directory ranges, and maps address ranges back to file offsets. Read checks each
 * offset against the buffer before reading and returns null instead of throwing on malformed
 * input. PeAt finds and validates the PE signature, Read walks the file header, the optional
 * header and the section table in that order, and Directory pulls individual data-directory
 * entries. ManagedCode then selects the section named il2cpp that can be compared.
 */
using System.Buffers.Binary;
using System.Text;

namespace ModManager.Core;

/// <summary>
/// One layout of the game's native image, read from its own PE headers rather than
/// anything hardcoded.
/// </summary>
public sealed record CodeImage(
    ulong ImageBase,
    uint TimeStamp,
    uint SizeOfImage,
    IReadOnlyList<ImageSection> Sections,
    ImageRange Relocations,
    ImageRange Functions)
{
    public const string ManagedSection = "il2cpp";
    public const int HeaderBytes = 4096;

    /// <summary>
    /// Offset in the DOS header of the 32-bit pointer to the PE signature.
    /// </summary>
    private const int PeOffsetAt = 60;
    private const int FileHeaderSize = 20;
    private const int SectionHeaderSize = 40;
    /// <summary>
    /// Optional-header magic for PE32+; 32-bit images are rejected.
    /// </summary>
    private const ushort Pe32Plus = 0x20B;
    /// <summary>
    /// IMAGE_SCN_MEM_EXECUTE in a section's characteristics.
    /// </summary>
    private const uint ExecutableCode = 0x20000000;

    /// <summary>
    /// This is null when there is no executable il2cpp section or when none has any bytes to
    /// compare.
    /// </summary>
    public ImageSection? ManagedCode =>
        Sections.FirstOrDefault(
            section => section.Name == ManagedSection && section.IsCode && section.Compared > 0);

    public static CodeImage? Read(ReadOnlySpan<byte> headers)
    {
        int pe;
        {
            int? at = PeAt(headers);
            if (at is null) return null;
            pe = at.Value;
        }
        // NumberOfSections and TimeDateStamp sit 6 and 8 bytes past the signature, that is, 2 and
        // 4 bytes into the file header.
        ushort sections = BinaryPrimitives.ReadUInt16LittleEndian(headers[(pe + 6)..]);
        uint timeStamp = BinaryPrimitives.ReadUInt32LittleEndian(headers[(pe + 8)..]);

        // SizeOfOptionalHeader is 16 bytes into the file header, which starts 4 bytes after the
        // signature.
        ushort optionalSize = BinaryPrimitives.ReadUInt16LittleEndian(headers[(pe + FileHeaderSize)..]);
        int optional = pe + 4 + FileHeaderSize;
        // At least 112 bytes are required so the fields read at 24, 56 and 108 exist before the
        // data directories begin.
        if (optionalSize < 112 || optional + optionalSize > headers.Length)
        {
            return null;
        }
        ReadOnlySpan<byte> optionalHeader = headers.Slice(optional, optionalSize);
        if (BinaryPrimitives.ReadUInt16LittleEndian(optionalHeader) != Pe32Plus)
        {
            return null;
        }

        uint directories = BinaryPrimitives.ReadUInt32LittleEndian(optionalHeader[108..]);
        ulong imageBase = BinaryPrimitives.ReadUInt64LittleEndian(optionalHeader[24..]);
        uint sizeOfImage = BinaryPrimitives.ReadUInt32LittleEndian(optionalHeader[56..]);

        // The section table follows the optional header directly, so its start depends on the
        // declared size, not a fixed offset.
        int first = optional + optionalSize;
        if (first + (long)sections * SectionHeaderSize > headers.Length)
        {
            return null;
        }

        var list = new List<ImageSection>();
        for (int i = 0; i < sections; i++)
        {
            ReadOnlySpan<byte> at = headers.Slice(first + i * SectionHeaderSize, SectionHeaderSize);
            ReadOnlySpan<byte> nameBytes = at[..8];
            int length = nameBytes.IndexOf((byte)0);
            // A name uses up to 8 bytes and is cut at the first zero byte. It uses all 8 bytes
            // when no zero is present.
            string name = Encoding.ASCII.GetString(length < 0 ? nameBytes : nameBytes[..length]);
            list.Add(new ImageSection(
                name,
                BinaryPrimitives.ReadUInt32LittleEndian(at[12..]),
                BinaryPrimitives.ReadUInt32LittleEndian(at[8..]),
                BinaryPrimitives.ReadUInt32LittleEndian(at[20..]),
                BinaryPrimitives.ReadUInt32LittleEndian(at[16..]),
                (BinaryPrimitives.ReadUInt32LittleEndian(at[36..]) & ExecutableCode) != 0));
        }

        // Directory 5 is the base relocation table and directory 3 is the exception table.
        return new CodeImage(
            imageBase,
            timeStamp,
            sizeOfImage,
            list,
            Directory(optionalHeader, directories, 5),
            Directory(optionalHeader, directories, 3));
    }

    /// <summary>
    /// A range maps only when it lies entirely within one section's raw file data. For a section at
    /// Rva 0x1000 with FileOffset 0x400, range 0x1200 maps to 0x600.
    /// </summary>
    public uint? FileOffsetOf(ImageRange range)
    {
        foreach (ImageSection section in Sections)
        {
            if (range.Rva >= section.Rva && range.End <= section.Rva + section.FileSize)
            {
                return section.FileOffset + (range.Rva - section.Rva);
            }
        }

        return null;
    }

    private static int? PeAt(ReadOnlySpan<byte> headers)
    {
        if (headers.Length < 64 || headers[0] != (byte)'M' || headers[1] != (byte)'Z')
        {
            return null;
        }
        // If the pointer leaves no room for the signature and the 20-byte file header, the buffer
        // is treated as invalid.
        int pe = BinaryPrimitives.ReadInt32LittleEndian(headers[PeOffsetAt..]);
        if (pe < 0 || pe > headers.Length - 4 - FileHeaderSize)
        {
            return null;
        }

        return headers[pe] != (byte)'P' || headers[pe + 1] != (byte)'E' || headers[pe + 2] != 0 || headers[pe + 3] != 0
            ? null : pe;
    }

    private static ImageRange Directory(ReadOnlySpan<byte> optional, uint count, int index)
    {
        // Data directories are 8-byte pairs of rva and size starting at optional-header offset
        // 112. Index 5, for example, is read at 152.
        int at = 112 + index * 8;
        // An entry past NumberOfRvaAndSizes or outside the header yields an empty range.
        if (count <= (uint)index || at + 8 > optional.Length)
        {
            return default;
        }

        return new ImageRange(
            BinaryPrimitives.ReadUInt32LittleEndian(optional[at..]),
            BinaryPrimitives.ReadUInt32LittleEndian(optional[(at + 4)..]));
    }
}
