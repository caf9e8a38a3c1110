/*
 * Tests the reading of native code images from bytes built by hand. Headers lays out PE32+ headers
 * with a code section named il2cpp and a .pdata section, which CodeImage reads or rejects. Image
 * places .pdata entries and unwind info at their RVAs for FunctionStarts. Relocation blocks are
 * parsed, ranges are widened past relocated bytes, and fixups are applied. CodeDiff collects runs
 * of changed bytes, CodeReading sorts them into Harmony hooks, claims and unexplained code, and
 * the runs are checked for joining across separately read chunks.
 */
using System.Buffers.Binary;

namespace Core.Tests;

public class CodeTests
{
    /// The first 4096 bytes of a PE32+ image with an il2cpp code section and a .pdata section.
    static byte[] Headers(ushort magic = 0x20B, int sections = 2)
    {
        // Offsets follow the PE format. e_lfanew at 60 points to the signature at 64. The file
        // header's section count is at 70, its time stamp at 72 and its optional header size at
        // 84. The optional header starts at 88.
        var bytes = new byte[4096];
        "MZ"u8.CopyTo(bytes);
        BinaryPrimitives.WriteInt32LittleEndian(bytes.AsSpan(60), 64);
        "PE\0\0"u8.CopyTo(bytes.AsSpan(64));
        BinaryPrimitives.WriteUInt16LittleEndian(bytes.AsSpan(70), (ushort)sections);
        BinaryPrimitives.WriteUInt32LittleEndian(bytes.AsSpan(72), 0x5F000000);
        BinaryPrimitives.WriteUInt16LittleEndian(bytes.AsSpan(84), 240);
        var optional = bytes.AsSpan(88, 240);
        BinaryPrimitives.WriteUInt16LittleEndian(optional, magic);
        // Image base at offset 24 and image size at 56. Sixteen data directories begin at 112;
        // directory 3 (exceptions) points to the .pdata at 0x3000 with 36 bytes, and directory 5
        // (base relocations) to 0x4000 with 26.
        BinaryPrimitives.WriteUInt64LittleEndian(optional[24..], 0x180000000);
        BinaryPrimitives.WriteUInt32LittleEndian(optional[56..], 0x6000);
        BinaryPrimitives.WriteUInt32LittleEndian(optional[108..], 16);
        BinaryPrimitives.WriteUInt32LittleEndian(optional[(112 + 3 * 8)..], 0x3000);
        BinaryPrimitives.WriteUInt32LittleEndian(optional[(116 + 3 * 8)..], 36);
        BinaryPrimitives.WriteUInt32LittleEndian(optional[(112 + 5 * 8)..], 0x4000);
        BinaryPrimitives.WriteUInt32LittleEndian(optional[(116 + 5 * 8)..], 26);
        void Section(int at, string name, uint rva, uint size, uint raw, uint rawSize, uint flags)
        {
            // The section table follows the 240-byte optional header at 88 + 240 = 328, with 40
            // bytes per section.
            var section = bytes.AsSpan(328 + at * 40, 40);
            System.Text.Encoding.ASCII.GetBytes(name).CopyTo(section);
            BinaryPrimitives.WriteUInt32LittleEndian(section[8..], size);
            BinaryPrimitives.WriteUInt32LittleEndian(section[12..], rva);
            BinaryPrimitives.WriteUInt32LittleEndian(section[16..], rawSize);
            BinaryPrimitives.WriteUInt32LittleEndian(section[20..], raw);
            BinaryPrimitives.WriteUInt32LittleEndian(section[36..], flags);
        }
        // The il2cpp section spans 0x2000 bytes in memory but only 0x1800 in the file. The test
        // expects Compared to be 0x1800, the part backed by file bytes.
        Section(0, "il2cpp", 0x1000, 0x2000, 0x400, 0x1800, 0x60000020);
        Section(1, ".pdata", 0x3000, 0x100, 0x1C00, 0x200, 0x40000040);
        return bytes;
    }

    [Fact]
    public void ReadsTheImageHeaders()
    {
        var image = CodeImage.Read(Headers())!;
        Assert.Equal((0x180000000UL, 0x5F000000u, 0x6000u), (image.ImageBase, image.TimeStamp, image.SizeOfImage));
        Assert.Equal(new ImageSection("il2cpp", 0x1000, 0x2000, 0x400, 0x1800, true), image.ManagedCode);
        Assert.Equal(0x1800u, image.ManagedCode!.Compared);
        Assert.Equal((new ImageRange(0x3000, 36), new ImageRange(0x4000, 26)), (image.Functions, image.Relocations));
        // 0x3010 lies 0x10 into .pdata, whose file data starts at 0x1C00, giving 0x1C10. The range
        // 0x2700..0x2900 falls inside il2cpp's memory span but past the end of its file data at
        // rva 0x2800, so it has no file offset.
        Assert.Equal(0x1C10u, image.FileOffsetOf(new ImageRange(0x3010, 8)));
        Assert.Null(image.FileOffsetOf(new ImageRange(0x2700, 0x200)));

        // The runtime's core library is a real PE image with a .text code section. It has no
        // il2cpp section, so ManagedCode is null.
        var runtime = File.ReadAllBytes(typeof(object).Assembly.Location).AsSpan(0, 4096);
        var real = CodeImage.Read(runtime)!;
        Assert.Contains(real.Sections, section => section.Name == ".text" && section.IsCode);
        Assert.Null(real.ManagedCode);
    }

    [Theory]
    [InlineData(0x10B, 2)]
    [InlineData(0x20B, 100)]
    [InlineData(0, 0)]
    public void ReadsNoImageFromOtherBytes(ushort magic, int sections)
    {
        // Three rejections: PE32 instead of PE32+; a section table of 100 entries, which would end
        // at 328 + 4000 bytes, past the 4096 given; and a broken "PE\0\0" signature. Input of 63
        // bytes cannot even hold e_lfanew.
        var bytes = Headers(magic, sections);
        if (magic == 0) bytes[65] = (byte)'X';
        Assert.Null(CodeImage.Read(bytes));
        Assert.Null(CodeImage.Read(bytes.AsSpan(0, 63)));
    }

    /// An image laid out by rva: a .pdata table at 0x3000 and unwind infos behind it.
    static byte[] Image()
    {
        // Each .pdata entry has three fields: start, end and unwind rva. The table of 36 bytes
        // holds three entries.
        var image = new byte[0x5000];
        void Entry(uint at, uint begin, uint end, uint unwind)
        {
            BinaryPrimitives.WriteUInt32LittleEndian(image.AsSpan((int)at), begin);
            BinaryPrimitives.WriteUInt32LittleEndian(image.AsSpan((int)at + 4), end);
            BinaryPrimitives.WriteUInt32LittleEndian(image.AsSpan((int)at + 8), unwind);
        }
        Entry(0x3000, 0x1000, 0x1100, 0x3100);
        Entry(0x300C, 0x1100, 0x1200, 0x3110);
        Entry(0x3018, 0x1200, 0x1300, 0x3121);
        image[0x3100] = 0x01;
        // Unwind info version 1 with the chain-info flag and one unwind code. The code count
        // rounds up to two codes, so the chained entry follows at 0x3114 + 4 = 0x3118, outside the
        // table. It leads to the function at 0x1000, which is why 0x1150 maps to 0x1000.
        image[0x3110] = 0x01 | 4 << 3;
        image[0x3112] = 1;
        Entry(0x3118, 0x1000, 0x1100, 0x3100);
        return image;
    }

    [Theory]
    [InlineData(0x1050u, 0x1000u)]
    [InlineData(0x1150u, 0x1000u)]
    [InlineData(0x1250u, null)]
    [InlineData(0x1300u, null)]
    [InlineData(0x0500u, null)]
    public void FindsTheFunctionStart(uint rva, uint? start)
    {
        var image = Image();
        // 0x1300 is the exclusive end of the last entry, and 0x0500 lies before all entries.
        // Neither has a start.
        Assert.Equal(start, FunctionStarts.Of((at, length) => image.AsSpan((int)at, length), new ImageRange(0x3000, 36), rva));
    }

    [Fact]
    public void ReadsAndAppliesRelocations()
    {
        // First block: page 0x1000, size 16, so four 2-byte entries. The type is in the top four
        // bits: 10 fixes 8 bytes, 3 fixes 4, and 0 is padding and skipped. The second block's
        // single entry lands at 0x5004.
        var table = new byte[26];
        BinaryPrimitives.WriteUInt32LittleEndian(table, 0x1000);
        BinaryPrimitives.WriteInt32LittleEndian(table.AsSpan(4), 16);
        ushort[] entries = [10 << 12 | 0x010, 3 << 12 | 0x008, 0, 10 << 12 | 0xFF0];
        for (var i = 0; i < 4; i++) BinaryPrimitives.WriteUInt16LittleEndian(table.AsSpan(8 + i * 2), entries[i]);
        BinaryPrimitives.WriteUInt32LittleEndian(table.AsSpan(16), 0x5000);
        BinaryPrimitives.WriteInt32LittleEndian(table.AsSpan(20), 10);
        BinaryPrimitives.WriteUInt16LittleEndian(table.AsSpan(24), 10 << 12 | 0x4);

        // Only relocations starting inside 0x1000..0x1FF4 are kept, sorted by address. 0x1FF0
        // stays although its 8 bytes run past the end.
        var found = Relocations.In(table, 0x1000, 0x1FF4);
        Assert.Equal([new Relocation(0x1008, 4), new Relocation(0x1010, 8), new Relocation(0x1FF0, 8)], found);
        // A boundary inside a relocated field moves to the field's end: 0x100A moves to 0x100C and
        // 0x1014 to 0x1018. 0x1010 begins a field and stays.
        Assert.Equal((0x100Cu, 0x1018u, 0x1010u), (Relocations.SafeEnd(0x100A, found), Relocations.SafeEnd(0x1014, found), Relocations.SafeEnd(0x1010, found)));

        var code = new byte[0x14];
        code[0x08] = 0xFF;
        code[0x0B] = 0xFF;
        code[0x10] = 1;
        // The delta is added to each field that lies wholly inside the buffer. 0xFF0000FF + 0x101
        // = 0xFF000200. The 8-byte field at 0x10 would end past the 0x14 bytes given, so it is
        // left alone.
        Relocations.Apply(code, 0x1000, found, 0x101);
        Assert.Equal([0x00, 0x02, 0x00, 0xFF], code[0x08..0x0C]);
        Assert.Equal(1, code[0x10]);
        // Cutting the table to 20 bytes leaves the second block's 8-byte header incomplete, so its
        // entry is dropped.
        Assert.Equal((4, 3), (Relocations.In(table, 0, 0x6000).Count, Relocations.In(table[..20], 0, 0x6000).Count));
    }

    [Fact]
    public void ExplainsChangedCode()
    {
        var expected = new byte[0x2000];
        var actual = (byte[])expected.Clone();
        actual[0x0] = actual[0x1] = actual[0x2] = actual[0x10] = actual[0x30] = actual[0x1FFF] = 9;
        var runs = new List<CodeRun>();
        // Six changed bytes make four runs. Adjacent changes at 0..2 join; the others stand alone.
        Assert.Equal(6, CodeDiff.Add(expected, actual, 0x1000, runs));
        Assert.Equal([new CodeRun(0x1000, 3), new CodeRun(0x1010, 1), new CodeRun(0x1030, 1), new CodeRun(0x2FFF, 1)], runs);

        // Functions exist only below 0x2000, so the change at 0x2FFF has none. The Harmony hook
        // covers 0x1000..0x100E, which explains the first run; the claim covers 0x1030. The run at
        // 0x1010 is left unexplained at offset 0x10 into its function.
        var reading = CodeReading.Explain(0x2000, runs, [CodeSpan.Hook(0x1000, CodeSource.Harmony), new CodeSpan(0x1000, 0x1030, 0x1031, CodeSource.Claim)],
            rva => rva < 0x2000 ? 0x1000 : null);
        Assert.Equal((0x2000L, 2, 1, 1, 0), (reading.Scanned, reading.Changed, reading.ByHarmony, reading.ByClaims, reading.Reported));
        Assert.Equal([new UnreportedCode(0x1000, 0x10, 1, 1), new UnreportedCode(0x2FFF, 0, 1, 1)], reading.Unreported);
        // Code whose function gets no name stays in Unnamed.
        var named = reading.Named(function => function == 0x1000 ? "Map.Draw" : null);
        Assert.Equal(["Map.Draw", null], named.Unreported.Select(code => code.Method));
        Assert.Equal([0x2FFFu], named.Unnamed);
    }

    [Fact]
    public void TurnsClaimsIntoSpansAndJoinsRunsAcrossChunks()
    {
        var claims = new ExiledToolkit.ClaimSet([], [], [], [new("a", "Map.Draw")],
            [new("a", "Map.Draw", 8, 4), new("a", "Map.Draw", -1, 4), new("a", "Map.Draw", 8, 0), new("a", "Map.Gone", 0, 4)]);
        // The byte claims with offset -1 and length 0 are dropped, and so is Map.Gone, which has
        // no address. The remaining claim gives 8..12 at both of Map.Draw's addresses.
        var spans = CodeSpan.OfClaims(claims, method => method == "Map.Draw" ? [0x1000u, 0x2000u] : []);
        Assert.Equal([CodeSpan.Hook(0x1000, CodeSource.Claim), CodeSpan.Hook(0x2000, CodeSource.Claim),
            new CodeSpan(0x1000, 0x1008, 0x100C, CodeSource.Claim), new CodeSpan(0x2000, 0x2008, 0x200C, CodeSource.Claim)], spans);

        var runs = new List<CodeRun>();
        // A run ending one chunk and a run starting the next join into one run of 2 at 0x1001.
        Assert.Equal((1, 1), (CodeDiff.Add(new byte[2], new byte[] { 0, 1 }, 0x1000, runs), CodeDiff.Add(new byte[2], new byte[] { 1, 0 }, 0x1002, runs)));
        Assert.Equal([new CodeRun(0x1001, 2)], runs);
    }
}
