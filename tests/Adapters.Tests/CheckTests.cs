// The HEALTH tab's two checks from the page's command down (the game's tables against the copy
// taken at load; the game's code against GameAssembly.dll), then the rules the table reading rests
// on, on the game's tables as GameFolder lays them out in IL2CPP memory.
using System.Runtime.InteropServices;
using ExiledToolkit;
using GameCore.HotUpdate;
using Il2CppInterop.Runtime;
using ModManager.Adapters;
using ModManager.Core;
using Xunit;
using Il2Cpp = Il2CppSystem.Collections.Generic;

/// <summary>
/// Drives the HEALTH tab's data and code checks through the page, then calls TableMemory directly
/// on the config manager's IL2CPP object. The page tests send "checkData" and poll the view until
/// each check reaches its final state. The direct tests learn the table shapes with Tables(), read
/// rows with Read(), and compare the results with the live dictionaries. Each test edits the shared
/// ConfigManager rows in place before reading, so every expected count and value depends on that
/// edit.
/// </summary>
public class CheckTests : World
{
    static ConfigManager Config => ConfigManager.Instance!;

    [Fact]
    public void TheDataCheckReportsChangesAfterLoadThatNoModClaimed()
    {
        // The fishing mod claims row 102's price, so the change on the next line is counted as
        // reported, giving the single reported change in the later assertion.
        Claims.Declare(new FieldClaim("com.example.fishing", "Config_Item", "102", "price", "9", 0));
        Config._Config_Item_Dict![102].price = 9;
        // Four fields change, but WebIcon is not among the learned Config_Action fields (ID,
        // ActionName, Duration, Kind), so only three changes appear as unreported.
        var chop = Config._Config_Action_Dict![1];
        (chop.ActionName, chop.WebIcon, chop.Duration, chop.Kind) = ("Chop fast", "saw", 2.5f, ActionKind.Cook);
        Open();
        Send("checkData");
        Until(() => View().GetProperty("dataCheck").GetProperty("state").GetString() == "done");
        var check = View().GetProperty("dataCheck");
        // 4 is the number of learned tables; the 9 rows include three item rows and three language
        // rows; 1 is the claimed price change.
        Assert.Equal((4, 9, 1), (check.GetProperty("tables").GetInt32(), check.GetProperty("rows").GetInt32(), check.GetProperty("reported").GetInt32()));
        var table = Assert.Single(check.GetProperty("unreported").EnumerateArray());
        Assert.Equal(("Config_Action", 3), (table.GetProperty("table").GetString(), table.GetProperty("changed").GetInt32()));
        // Each change is joined as "row field was now". The text field shows empty was and now,
        // Duration shows 4 to 2.5, and Kind shows enum names, Gather to Cook.
        Assert.Equal(["1 ActionName  ", "1 Duration 4 2.5", "1 Kind Gather Cook"], table.GetProperty("shown").EnumerateArray()
            .Select(change => string.Join(" ", new[] { "row", "field", "was", "now" }.Select(name => change.GetProperty(name).GetString()))));
    }

    [Fact]
    public void TheCodeCheckSaysItCannotScanWhereTheGamesCodeCannotBeRead()
    {
        Open();
        Send("checkData");
        // The code check never runs here; the view must end in "noScan", with "unreadable" as the
        // reason.
        Until(() => View().GetProperty("codeCheck").GetProperty("state").GetString() == "noScan");
        Assert.Equal("unreadable", View().GetProperty("codeCheck").GetProperty("reason").GetString());
    }

    /// <summary>
    /// The no-op lambda discards the callback argument; each call learns the shapes again from the
    /// object's class.
    /// </summary>
    static IReadOnlyList<TableShape> Tables() => TableMemory.Learn(IL2CPP.il2cpp_object_get_class(Config.Pointer), _ => { });

    static (int? Count, List<(RowKey Key, nint Row, ulong[] Cells)> Rows) Read(TableShape shape)
    {
        var rows = new List<(RowKey, nint, ulong[])>();
        // Cells are copied with ToArray so each kept row holds the values seen during that
        // callback; Read returns the count, which is null when the layout no longer matches.
        return (TableMemory.Read(shape, Config.Pointer, (key, row, cells) => rows.Add((key, row, cells.ToArray()))), rows);
    }

    [Fact]
    public void LearnsEachTableWithItsKeysAndTheFieldsTheGameDoesNotSetItself()
    {
        var tables = Tables();
        Assert.Equal(["Config_Item", "Config_ProductionList", "Config_Language", "Config_Action"], tables.Select(table => table.Table));
        Assert.Equal(["ID Whole", "ItemName Text", "ItemName_Local Text", "Category Whole", "weight Whole", "price Whole"],
            tables[0].Fields.Select(field => $"{field.Name} {field.Kind}"));
        Assert.Equal(["ID Whole", "ActionName Text", "Duration Float", "Kind Whole"], tables[3].Fields.Select(field => $"{field.Name} {field.Kind}"));
        // Ordering the enum names by key gives Gather, Craft, Cook.
        Assert.Equal("Gather Craft Cook", string.Join(" ", tables[3].Fields[3].Names!.OrderBy(name => name.Key).Select(name => name.Value)));
        Assert.Equal([RowKey.Of("Item_Wood"), RowKey.Of("Item_Fish"), RowKey.Of("Item_GrilledFish")], Read(tables[2]).Rows.Select(row => row.Key));
        // After 102 is removed from the live dictionary, reading shows only 101 and 103, so Read
        // walks the dictionary as it is now, not as it was when learned.
        Config._Config_Item_Dict!.Remove(102);
        Assert.Equal([RowKey.Of(101), RowKey.Of(103)], Read(tables[0]).Rows.Select(row => row.Key));
    }

    [Fact]
    public void ReadsTextAndListsByWhatTheyHoldAndReportsEnumsByName()
    {
        var (actions, recipes) = (Tables()[3], Tables()[1]);
        var before = Read(actions).Rows[0].Cells.Concat(Read(recipes).Rows[0].Cells).ToList();
        var chop = Config._Config_Action_Dict![1];
        chop.ActionName = "Chop";
        var materials = new Il2Cpp.List<int>();
        materials.Add(101);
        materials.Add(102);
        Config._Config_ProductionList_Dict![1].MaterialList = materials;
        // A new string and a new list with the starting contents leave every cell unchanged, so
        // text and list cells depend on what they hold, not on object addresses.
        Assert.Equal(before, Read(actions).Rows[0].Cells.Concat(Read(recipes).Rows[0].Cells));
        materials.Add(103);
        // Adding 103 to the same list changes the last recipe cell.
        Assert.NotEqual(before[^1], Read(recipes).Rows[0].Cells[^1]);
        (chop.ActionName, chop.Kind) = ("Chop!", ActionKind.Craft);
        var (_, row, cells) = Read(actions).Rows[0];
        // ReportedValue turns cells back into text: the ID, the string, the float 4 as "4", and
        // Kind as its enum name.
        Assert.Equal(["1", "Chop!", "4", "Craft"], actions.Columns.Select((column, at) => TableMemory.ReportedValue(row, column, cells[at])));
        chop.Kind = (ActionKind)7;
        // The value 7 has no enum name, so it is reported as its number.
        Assert.Equal("7", TableMemory.ReportedValue(row, actions.Columns[3], Read(actions).Rows[0].Cells[3]));
    }

    [Theory]
    [InlineData("a row of another class")]
    [InlineData("a dictionary of another class")]
    [InlineData("a count past the entries")]
    public void ATableNoLongerLaidOutAsLearnedIsNotRead(string change)
    {
        // The shape is learned before the layout is changed, so it still describes the original
        // layout.
        var items = Tables()[0];
        var dictionary = Config._Config_Item_Dict!;
        // Each branch breaks the learned layout in one way: it puts a Config_Action into item row
        // 101, points the item-dictionary field at the language dictionary, or sets _count to 99,
        // past the real entries.
        if (change == "a row of another class") new Il2Cpp.Dictionary<int, Il2CppSystem.Object>(dictionary.Pointer)[101] = new Config_Action();
        else if (change == "a dictionary of another class") Marshal.WriteIntPtr(Il2CppRegistry.FieldAt(Config.Pointer, "_Config_Item_Dict"), Config._Config_Language_Dict!.Pointer);
        else Marshal.WriteInt32(Il2CppRegistry.FieldAt(dictionary.Pointer, "_count"), 99);
        Assert.Null(Read(items).Count);
    }
}
