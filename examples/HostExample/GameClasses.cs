// The game's part of IL2CPP memory, made by hand: the classes GameAssembly has for ConfigManager, its
// Config_* rows, the ActionKind enum and the mscorlib List and Dictionary instances the tables use,
// with their fields' type codes and offsets as IL2CPP lays them out (an object's fields after its
// 16-byte header; a value type's field offsets counted as if boxed). Each class is bound to its
// interop type, so the interop objects the game stand-in makes live in that memory.
using GameCore.HotUpdate;
using Il2CppInterop.Runtime;
using Il2Cpp = Il2CppSystem.Collections.Generic;

namespace HostExample;

public static class GameClasses
{
    const int Whole = 0x08, Single = 0x0C, Text = 0x0E, GenericInstance = 0x15, Array = 0x1D;
    const int Private = 0x0001, Public = 0x0006, Constant = Public | 0x0010 | 0x0040 | 0x8000;

    /// <summary>Registers the classes once per process, as GameAssembly has them from the start.</summary>
    public static void Register()
    {
        if (Il2CppRegistry.ClassFor(typeof(ConfigManager)) != 0) return;
        var corlib = Il2CppRegistry.AddImage("mscorlib.dll");
        var game = Il2CppRegistry.AddImage("HotUpdate.dll");
        var sizes = new Dictionary<nint, int>();
        var obj = Il2CppRegistry.AddClass(corlib, "Object", instanceSize: 16);
        (nint Type, nint Class) Primitive(string name, int code, int size)
        {
            var klass = Il2CppRegistry.AddClass(corlib, name, obj, isValueType: code != Text);
            Il2CppRegistry.ClassOf(klass).ValueSize = size;
            var type = Il2CppRegistry.ClassOf(klass).Type = Il2CppRegistry.AddType(code, klass);
            sizes[type] = size;
            return (type, klass);
        }
        var (whole, int32) = Primitive("Int32", Whole, 4);
        var (single, _) = Primitive("Single", Single, 4);
        var (text, texts) = Primitive("String", Text, 8);
        Il2CppRegistry.Bind(typeof(string), texts);

        nint ArrayOf(nint element, int size)
        {
            var klass = Il2CppRegistry.AddClass(corlib, Il2CppRegistry.ClassOf(element).Name + "[]", obj);
            (Il2CppRegistry.ClassOf(klass).Element, Il2CppRegistry.ClassOf(klass).ElementSize) = (element, size);
            return Il2CppRegistry.AddType(Array, klass);
        }
        // Fields one after the other from offset 16, each aligned to its size.
        nint Class(nint image, string name, Type? bound, params (string Name, nint Type)[] fields)
        {
            var klass = Il2CppRegistry.AddClass(image, name, obj);
            var at = 16;
            foreach (var (field, type) in fields)
            {
                var size = sizes.GetValueOrDefault(type, 8);
                at = (at + size - 1) / size * size;
                Il2CppRegistry.AddField(klass, field, type, at, field.StartsWith('<') ? Private : Public);
                at += size;
            }
            Il2CppRegistry.ClassOf(klass).InstanceSize = (at + 7) / 8 * 8;
            if (bound != null) Il2CppRegistry.Bind(bound, klass);
            return klass;
        }
        nint Row(string name, Type bound, params (string Property, nint Type)[] fields) =>
            Il2CppRegistry.ClassOf(Class(game, name, bound, fields.Select(field => ($"<{field.Property}>k__BackingField", field.Type)).ToArray())).Type;
        nint ListOf(Type bound, nint item, int size) =>
            Il2CppRegistry.AddType(GenericInstance, Class(corlib, "List`1", bound, ("_items", ArrayOf(item, size)), ("_size", whole)));
        // An entry is { int hashCode; int next; TKey key; TValue value }, 24 bytes with these keys and rows.
        nint DictionaryOf(Type bound, nint key, nint row)
        {
            var entry = Il2CppRegistry.AddClass(corlib, "Entry", isValueType: true);
            Il2CppRegistry.AddField(entry, "hashCode", whole, 16);
            Il2CppRegistry.AddField(entry, "next", whole, 20);
            Il2CppRegistry.AddField(entry, "key", key, 24);
            Il2CppRegistry.AddField(entry, "value", row, 32);
            Il2CppRegistry.ClassOf(entry).ValueSize = 24;
            return Il2CppRegistry.AddType(GenericInstance, Class(corlib, "Dictionary`2", bound,
                ("_buckets", ArrayOf(int32, 4)), ("_entries", ArrayOf(entry, 24)), ("_count", whole), ("_freeList", whole)));
        }

        var kind = Il2CppRegistry.AddClass(game, "ActionKind", obj, isValueType: true);
        (Il2CppRegistry.ClassOf(kind).EnumBase, Il2CppRegistry.ClassOf(kind).ValueSize) = (whole, 4);
        Il2CppRegistry.AddField(kind, "value__", whole, 16, Public);
        foreach (var value in Enum.GetValues<ActionKind>())
            Il2CppRegistry.AddField(kind, value.ToString(), Il2CppRegistry.ClassOf(kind).Type, 0, Constant, (int)value);
        sizes[Il2CppRegistry.ClassOf(kind).Type] = 4;

        var ids = ListOf(typeof(Il2Cpp.List<int>), int32, 4);
        var item = Row("Config_Item", typeof(Config_Item), ("ID", whole), ("ItemName", text), ("ItemName_Local", text), ("WebIcon", text),
            ("Icon", text), ("Category", whole), ("weight", whole), ("price", whole));
        var recipe = Row("Config_ProductionList", typeof(Config_ProductionList), ("ID", whole), ("ProductID", ids), ("MaterialList", ids));
        var language = Row("Config_Language", typeof(Config_Language), ("ID", text), ("English", text), ("Chinese", text));
        var action = Row("Config_Action", typeof(Config_Action), ("ID", whole), ("ActionName", text), ("WebIcon", text),
            ("Duration", single), ("Kind", Il2CppRegistry.ClassOf(kind).Type));
        Class(game, "ConfigManager", typeof(ConfigManager),
            ("_Config_Item_Dict", DictionaryOf(typeof(Il2Cpp.Dictionary<int, Config_Item>), whole, item)),
            ("_Config_ProductionList_Dict", DictionaryOf(typeof(Il2Cpp.Dictionary<int, Config_ProductionList>), whole, recipe)),
            ("_Config_Language_Dict", DictionaryOf(typeof(Il2Cpp.Dictionary<string, Config_Language>), text, language)),
            ("_Config_Action_Dict", DictionaryOf(typeof(Il2Cpp.Dictionary<int, Config_Action>), whole, action)),
            ("_towerWaveRewardTiers", ids));
    }
}
