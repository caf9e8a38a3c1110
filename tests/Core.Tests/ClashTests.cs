/*
 * Tests the clash finding in ExiledToolkit. PatchOverlaps pairs mods whose patches share a method
 * and judges each pair. ClaimClashes compares what mods claim to change: rows, field values,
 * additions, hooks and byte writes, taken from one shared ClaimSet. It also finds fields that a
 * later writer overwrote and compares printed values. Further tests cover TableCopy and TableDiff
 * turning table changes into a list that DataCheck.Sort splits into reported and unreported, and
 * CodeSpan turning hooks and byte claims into address spans.
 */
using ExiledToolkit;

namespace Core.Tests;

public class ClashTests
{
    static PatchedMethod Patched(string method, params PatchUse[] uses) => new(method, uses);

    /// <summary>
    /// Flattens one mod's overlaps into text of the form "guid risk: kind where [last word]". A
    /// single string comparison then checks both the contents and the order of the result.
    /// </summary>
    static string Show(IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> found, string guid) => string.Join("; ",
        found[guid].Select(o => o.Guid + " " + o.Risk + ": " + string.Join(", ", o.Clashes.Select(c => c.Kind + " " + c.Where + (c.LastWord is null ? "" : " last " + c.LastWord)))));

    [Fact]
    public void FindsPatchOverlapsBetweenMods()
    {
        // Only com.a and com.b come out as keys. The perfanalyzer's rewrites count against no one,
        // and neither does com.c's rewrite of Map.Load beside it.
        var found = PatchOverlaps.Find([
            Patched("Map.Draw", new("com.a", PatchEffect.SetsResult, 5), new("com.b", PatchEffect.SetsResult, 1), new("com.b", PatchEffect.RunsAfter)),
            Patched("Map.Update", new("com.a", PatchEffect.RunsBefore), new("com.b", PatchEffect.RunsAfter), new("com.dev.survivallog.perfanalyzer", PatchEffect.Rewrites)),
            Patched("Map.Load", new("com.c", PatchEffect.Rewrites), new("com.dev.survivallog.perfanalyzer", PatchEffect.Rewrites))]);
        Assert.Equal(["com.a", "com.b"], found.Keys.Order());
        var overlap = Assert.Single(found["com.b"]);
        // On Map.Draw both mods set the result, which makes the pair LikelyClash. With the numbers
        // 5 and 1, the last word goes to com.a.
        Assert.Equal(("com.a", PatchRisk.LikelyClash), (overlap.Guid, overlap.Risk));
        Assert.Equal(["Map.Draw", "Map.Update"], overlap.Methods.Select(m => m.Method));
        Assert.Equal((ClashReason.BothSetResult, "com.a"), (overlap.Methods[0].Reason, overlap.Methods[0].LastWord));
        // Both of com.b's uses on Map.Draw are joined into one list for that method.
        Assert.Equal([PatchEffect.RunsAfter, PatchEffect.SetsResult], overlap.Methods[0].Mine);
        // Map.Update, where one mod runs before and the other after, counts as harmless. The
        // pair's overall risk still comes from Map.Draw.
        Assert.Equal(PatchRisk.Harmless, overlap.Methods[1].Risk);
    }

    [Theory]
    [InlineData(new[] { PatchEffect.CanSkip, PatchEffect.Rewrites }, false, new[] { PatchEffect.Rewrites }, PatchRisk.LikelyClash, ClashReason.BothRewrite)]
    [InlineData(new[] { PatchEffect.CanSkip }, false, new[] { PatchEffect.Rewrites }, PatchRisk.LikelyClash, ClashReason.SkipDropsRewrite)]
    [InlineData(new[] { PatchEffect.ChangesArgs }, false, new[] { PatchEffect.ChangesArgs, PatchEffect.CanSkip }, PatchRisk.MayClash, ClashReason.BothChangeArgs)]
    [InlineData(new[] { PatchEffect.RunsBefore }, false, new[] { PatchEffect.CanSkip }, PatchRisk.MayClash, ClashReason.Skips)]
    [InlineData(new[] { PatchEffect.RunsBefore }, true, new[] { PatchEffect.CanSkip }, PatchRisk.Harmless, ClashReason.None)]
    [InlineData(new[] { PatchEffect.RunsAfter }, false, new[] { PatchEffect.Rewrites }, PatchRisk.MayClash, ClashReason.Rewrites)]
    public void JudgesTwoPatchesOnOneMethod(PatchEffect[] mine, bool checksSkip, PatchEffect[] theirs, PatchRisk risk, ClashReason reason)
    {
        // The judgement is checked in both orders and must come out the same. For example, a skip
        // is harmless only when the other side checks for it (the checksSkip case), whichever side
        // is passed first.
        Assert.Equal((risk, reason), PatchOverlaps.Judge(new(mine, checksSkip), new(theirs)));
        Assert.Equal((risk, reason), PatchOverlaps.Judge(new(theirs), new(mine, checksSkip)));
    }

    /// <summary>
    /// Shared by several tests. In the expected strings, the higher trailing number gets the last
    /// word: 2 over 1 for Items 5 Price, 9 over 5 for Recipes 1 Parts. Byte writes are method,
    /// offset and length, so com.a's 4..8 and com.b's 7..9 on Map.Load overlap, while 10..14 and
    /// 14..15 on Map.Tick only touch.
    /// </summary>
    static readonly ClaimSet Claims = new(
        [new("com.a", "Items", "5"), new("com.b", "Items", "5")],
        [new("com.a", "Items", "5", "Price", "10", 1), new("com.b", "Items", "5", "Price", "10.0000001", 2), new("com.c", "Items", "6", "Price", "3", 1),
         new("com.a", "Recipes", "1", "Parts", "x", 5), new("com.b", "Items", "7", "Name", "Axe", 1), new("com.c", "Items", "7", "Name", "Saw", 2)],
        [new("com.b", "Recipes", "1", "Parts", 3), new("com.c", "Recipes", "1", "Parts", 9)],
        [new("com.a", "Map.Draw"), new("com.b", "Map.Draw"), new("com.c", "Map.Load")],
        [new("com.a", "Map.Load", 4, 4), new("com.b", "Map.Load", 7, 2), new("com.c", "Map.Tick", 10, 4), new("com.b", "Map.Tick", 14, 1)]);

    [Fact]
    public void FindsClaimClashesBetweenMods()
    {
        // The patch on "Map.Load(int)" matches claims on "Map.Load", so its parameter list does
        // not keep it apart. com.d appears only through its patch on Map.Tick, over com.c's bytes.
        var found = ClaimClashes.Find(Claims, [Patched("Map.Load(int)", new PatchUse("com.a", PatchEffect.RunsBefore)), Patched("Map.Tick", new PatchUse("com.d", PatchEffect.RunsAfter))]);
        Assert.Equal("com.b LikelyClash: SameRow Items 5, SameValue Items 5 Price last com.b, BothHook Map.Draw, SameBytes Map.Load, BytesUnderHook Map.Load, " +
            "SetAfterAdded Recipes 1 Parts last com.a; com.c LikelyClash: HookAndPatch Map.Load, BytesUnderHook Map.Load, AddedAfterSet Recipes 1 Parts last com.c", Show(found, "com.a"));
        Assert.Equal("com.a LikelyClash: HookAndPatch Map.Load, BytesUnderHook Map.Load, AddedAfterSet Recipes 1 Parts last com.c; " +
            "com.b LikelyClash: SameValue Items 7 Name last com.c, BytesUnderHook Map.Load, BothAdd Recipes 1 Parts; com.d LikelyClash: BytesUnderHook Map.Tick", Show(found, "com.c"));
    }

    [Fact]
    public void FindsFieldsAnotherWriterChanged()
    {
        // The callback gives the value found now, or null to skip a field. Name is now "Axe" where
        // com.c, the last writer, wrote "Saw", so com.c is flagged. For Items 5 Price,
        // "10.0000000001" counts as equal to com.b's value, so no clash arises there.
        var over = ClaimClashes.WrittenOver(Claims, field => field.Field == "Name" ? "Axe" : field.Row == "5" ? "10.0000000001" : null);
        Assert.Equal(["com.c"], over.Keys);
        var clash = Assert.Single(Assert.Single(over["com.c"]).Clashes);
        Assert.Equal(new ClaimClash(ClaimKind.WrittenOver, PatchRisk.LikelyClash, "Items 7 Name", "Saw", "Axe"), clash);
        // After Merge, the written-over clashes appear under an entry whose Guid is empty.
        var merged = ClaimClashes.Merge(ClaimClashes.Find(Claims, []), over);
        Assert.Contains(merged["com.c"], o => o.Guid == "");
    }

    /// <summary>
    /// Numbers close enough count as the same; text must match exactly.
    /// </summary>
    [Theory]
    [InlineData("10", "10.001", false)]
    [InlineData("1000", "1000.0005", true)]
    [InlineData("0.5", "0.5000000001", true)]
    [InlineData("True", "True", true)]
    [InlineData("x", "y", false)]
    public void ComparesPrintedValues(string a, string b, bool same) => Assert.Equal(same, ClaimClashes.SameValue(a, b));

    [Fact]
    public void SortsTableChangesIntoReportedAndNot()
    {
        // Color's Names map prints 1 as "Red", while the unnamed 2 prints as a number. Whole and
        // Float values are packed with TableValues.
        var fields = new TableField[] { new("Price", FieldKind.Whole), new("Color", FieldKind.Whole) { Names = new Dictionary<long, string> { [1] = "Red" } }, new("Weight", FieldKind.Float), new("Name", FieldKind.Text) };
        var copy = new TableCopy("Items", fields);
        copy.Add(RowKey.Of(5), [TableValues.OfWhole(10), 1, TableValues.OfFloat(1.5f), 100]);
        copy.Add(RowKey.Of(6), [TableValues.OfWhole(1), 1, TableValues.OfFloat(1f), 100]);
        copy.Add(RowKey.Of(7), [0, 0, 0, 0]);
        // A row key may be added only once.
        Assert.Throws<ArgumentException>(() => copy.Add(RowKey.Of(7), [0, 0, 0, 0]));
        var diff = new TableDiff(copy);
        diff.Row(RowKey.Of(5), [TableValues.OfWhole(-3), 2, TableValues.OfFloat(-2.25f), 200]);
        diff.Row(RowKey.Of(6), [TableValues.OfWhole(1), 1, TableValues.OfFloat(1f), 100]);
        diff.Row(RowKey.Of(8), [0, 0, 0, 0]);
        // Finish lists the changed values in field order, then added rows, then rows of the copy
        // that were never passed to Row (here 7). Row 6 is passed unchanged and yields nothing.
        var changes = diff.Finish();
        Assert.Equal(["Items 5 Price 10>-3", "Items 5 Color Red>2", "Items 5 Weight 1.5>-2.25", "Items 5 Name >", "Items 8 added", "Items 7 removed"], changes.Select(change => change switch
        {
            TableChange.ValueChanged v => $"{v.Table} {v.Row} {v.Field} {v.Was}>{v.Now}",
            TableChange.RowAdded a => $"{a.Table} {a.Row} added",
            _ => $"{change.Table} {change.Row} removed",
        }));

        // With com.x now claiming row Items 8, the added row is reported, and so is the Price
        // change on row 5, which com.a and com.b claim. That makes 2. Weight names com.w as a
        // writer of its field; com.v's "Other" matches nothing.
        var done = DataCheck.Sort(1, 3, changes, Claims with { Rows = [new("com.x", "Items", "8")] },
            new Dictionary<string, IReadOnlyList<string>> { ["com.w"] = ["Items.Weight"], ["com.v"] = ["Other"] });
        Assert.Equal((1, 3, 2), (done.Tables, done.Rows, done.Reported));
        var table = Assert.Single(done.Unreported);
        Assert.Equal(("Items", 0, 1, 3, "com.w"), (table.Table, table.Added, table.Removed, table.Changed, string.Join(",", table.Writers)));
    }

    [Fact]
    public void TurnsClaimsIntoCodeSpans()
    {
        // Each hook becomes a 0xE-byte span at every address of its method, so Map.Draw appears
        // once for com.a and once for com.b. com.x's byte claims with offset -1 and with length 0
        // give no span, and Map.Tick has no address, so it gives none either.
        var spans = CodeSpan.OfClaims(Claims with { Bytes = [.. Claims.Bytes, new("com.x", "Map.Load", -1, 4), new("com.x", "Map.Load", 0, 0)] },
            method => method switch { "Map.Draw" => [0x1000u, 0x2000u], "Map.Load" => [0x3000u], _ => [] });
        Assert.Equal(["1000:1000-100E", "2000:2000-200E", "1000:1000-100E", "2000:2000-200E", "3000:3000-300E", "3000:3004-3008", "3000:3007-3009"],
            spans.Select(s => $"{s.Function:X}:{s.Start:X}-{s.End:X}"));
    }
}
