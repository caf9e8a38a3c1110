// Stand-in for the game's GameCore.HotUpdate config tables (ConfigManager and its rows) as the
// interop assembly shows them. The game fills the tables itself (here: whoever plays the game) and
// then runs InitTowerWaveRewardTiers, the load step mods hook; the call goes through the HarmonyLib
// stand-in the way a detour would, so the patches on it run.
namespace GameCore.HotUpdate;

public enum LanguageType { English = 0, Chinese = 1 }

public enum ItemCategory { None = 0, Material = 1, Food = 2, Tool = 3, Weapon = 4 }

public enum ActionKind { Gather = 0, Craft = 1, Cook = 2 }

// Each row class and ConfigManager lives in IL2CPP memory, in the class the game registered for it;
// the properties read and write the game's fields (a property's backing field) in place.
public class Config_Item : Il2CppSystem.Object
{
    public Config_Item() : base(typeof(Config_Item)) { }
    public Config_Item(nint pointer) : base(pointer) { }
    public int ID { get => Get<int>(); set => Set(value); }
    public string ItemName { get => Get<string>() ?? ""; set => Set(value); }
    public string ItemName_Local { get => Get<string>() ?? ""; set => Set(value); }
    public string WebIcon { get => Get<string>() ?? ""; set => Set(value); }
    public string Icon { get => Get<string>() ?? ""; set => Set(value); }
    public int Category { get => Get<int>(); set => Set(value); }
    public int weight { get => Get<int>(); set => Set(value); }
    public int price { get => Get<int>(); set => Set(value); }
}

public class Config_ProductionList : Il2CppSystem.Object
{
    public Config_ProductionList() : base(typeof(Config_ProductionList)) { }
    public Config_ProductionList(nint pointer) : base(pointer) { }
    public int ID { get => Get<int>(); set => Set(value); }
    public Il2CppSystem.Collections.Generic.List<int>? ProductID { get => Get<Il2CppSystem.Collections.Generic.List<int>?>(); set => Set(value); }
    public Il2CppSystem.Collections.Generic.List<int>? MaterialList { get => Get<Il2CppSystem.Collections.Generic.List<int>?>(); set => Set(value); }
}

/// <summary>One text key of the game's language table, in both languages.</summary>
public class Config_Language : Il2CppSystem.Object
{
    public Config_Language() : base(typeof(Config_Language)) { }
    public Config_Language(nint pointer) : base(pointer) { }
    public string ID { get => Get<string>() ?? ""; set => Set(value); }
    public string English { get => Get<string>() ?? ""; set => Set(value); }
    public string Chinese { get => Get<string>() ?? ""; set => Set(value); }
}

/// <summary>One thing the player can do, how long it takes and of which kind it is.</summary>
public class Config_Action : Il2CppSystem.Object
{
    public Config_Action() : base(typeof(Config_Action)) { }
    public Config_Action(nint pointer) : base(pointer) { }
    public int ID { get => Get<int>(); set => Set(value); }
    public string ActionName { get => Get<string>() ?? ""; set => Set(value); }
    public string WebIcon { get => Get<string>() ?? ""; set => Set(value); }
    public float Duration { get => Get<float>(); set => Set(value); }
    public ActionKind Kind { get => Get<ActionKind>(); set => Set(value); }
}

public class ConfigManager : Il2CppSystem.Object
{
    public ConfigManager() : base(typeof(ConfigManager)) { }
    public ConfigManager(nint pointer) : base(pointer) { }

    /// <summary>The game's one config manager, once it exists.</summary>
    public static ConfigManager? Instance { get; set; }

    public Il2CppSystem.Collections.Generic.Dictionary<int, Config_Item>? _Config_Item_Dict { get => Get<Il2CppSystem.Collections.Generic.Dictionary<int, Config_Item>?>(); set => Set(value); }
    public Il2CppSystem.Collections.Generic.Dictionary<int, Config_ProductionList>? _Config_ProductionList_Dict { get => Get<Il2CppSystem.Collections.Generic.Dictionary<int, Config_ProductionList>?>(); set => Set(value); }
    public Il2CppSystem.Collections.Generic.Dictionary<string, Config_Language>? _Config_Language_Dict { get => Get<Il2CppSystem.Collections.Generic.Dictionary<string, Config_Language>?>(); set => Set(value); }
    public Il2CppSystem.Collections.Generic.Dictionary<int, Config_Action>? _Config_Action_Dict { get => Get<Il2CppSystem.Collections.Generic.Dictionary<int, Config_Action>?>(); set => Set(value); }
    public Il2CppSystem.Collections.Generic.List<int>? _towerWaveRewardTiers { get => Get<Il2CppSystem.Collections.Generic.List<int>?>(); set => Set(value); }

    public void InitTowerWaveRewardTiers() =>
        HarmonyLib.PatchedCall.Run(typeof(ConfigManager).GetMethod(nameof(InitTowerWaveRewardTiers))!, this, System.Array.Empty<object?>(),
            () => _towerWaveRewardTiers = new Il2CppSystem.Collections.Generic.List<int>());
}
