// Stand-in for the game's GameCore.HotUpdate config tables (ConfigManager and its rows) as the
// interop assembly shows them. The game fills the tables itself (here: whoever plays the game) and
// then runs InitTowerWaveRewardTiers, the load step mods hook; the call goes through the HarmonyLib
// stand-in the way a detour would, so the patches on it run.
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.InteropTypes;

namespace GameCore.HotUpdate;

public enum LanguageType { English = 0, Chinese = 1 }

public enum ItemCategory { None = 0, Material = 1, Food = 2, Tool = 3, Weapon = 4 }

public class Config_Item
{
    public int ID { get; set; }
    public string ItemName { get; set; } = "";
    public string ItemName_Local { get; set; } = "";
    public string WebIcon { get; set; } = "";
    public string Icon { get; set; } = "";
    public int Category { get; set; }
    public int weight { get; set; }
    public int price { get; set; }
}

public class Config_ProductionList
{
    public int ID { get; set; }
    public Il2CppSystem.Collections.Generic.List<int>? ProductID { get; set; }
    public Il2CppSystem.Collections.Generic.List<int>? MaterialList { get; set; }
}

/// <summary>One text key of the game's language table, in both languages.</summary>
public class Config_Language
{
    public string ID { get; set; } = "";
    public string English { get; set; } = "";
    public string Chinese { get; set; } = "";
}

public class ConfigManager : Il2CppObjectBase
{
    public ConfigManager() : base(IL2CPP.il2cpp_object_new(0)) { }
    public ConfigManager(nint pointer) : base(pointer) { }

    /// <summary>The game's one config manager, once it exists.</summary>
    public static ConfigManager? Instance { get; set; }

    public Il2CppSystem.Collections.Generic.Dictionary<int, Config_Item>? _Config_Item_Dict { get; set; }
    public Il2CppSystem.Collections.Generic.Dictionary<int, Config_ProductionList>? _Config_ProductionList_Dict { get; set; }
    public Il2CppSystem.Collections.Generic.Dictionary<string, Config_Language>? _Config_Language_Dict { get; set; }
    public Il2CppSystem.Collections.Generic.List<int>? _towerWaveRewardTiers { get; set; }

    public void InitTowerWaveRewardTiers() =>
        HarmonyLib.PatchedCall.Run(typeof(ConfigManager).GetMethod(nameof(InitTowerWaveRewardTiers))!, this, System.Array.Empty<object?>(),
            () => _towerWaveRewardTiers = new Il2CppSystem.Collections.Generic.List<int>());
}
