/*
 * Describes the items and categories of the game's catalog, and offers two helpers. One tells
 * whether any loaded mod has an item or category setting, which is the only case that needs the
 * catalog. The other counts, for each item id, the recipes that take that item.
 */
namespace ModManager.Core;

/// <summary>An item of the game's catalog: its id, names in every language, icon and category.</summary>
public sealed record CatalogItem(int Id, Description Name, string Icon, int Category)
{
    /// <summary>Weight in grams; 0 if the game does not say.</summary>
    public int Grams { get; init; }
    /// <summary>The store's sale price; 0 likewise.</summary>
    public int Price { get; init; }
    /// <summary>How many recipes need this item as an input; 0 likewise, and for an item no recipe takes.</summary>
    public int RecipeUses { get; init; }
}

public sealed record CategoryName(int Id, Description Name);

/// <summary>
/// Helpers for the game's item catalog, for settings that list item ids.
/// </summary>
public static class GameItems
{
    /// <summary>True if any loaded mod has a setting that asks for an item or category.</summary>
    public static bool AreNeeded(IEnumerable<ModEntry> mods) => mods.Any(mod => mod.State is ModState.Loaded loaded
        && loaded.Settings.Any(setting => setting.Kind is SettingKind.Item or SettingKind.ItemList or SettingKind.ItemCounts or SettingKind.Category));

    /// <summary>For each catalog item, how many recipes take it as an input.</summary>
    public static IReadOnlyDictionary<int, int> RecipeUses(IEnumerable<IEnumerable<int>> recipes)
    {
        var uses = new Dictionary<int, int>();
        foreach (var recipe in recipes)
        {
            // Count a recipe once per item it lists several times.
            foreach (var item in recipe.Distinct())
            {
                // For example, recipes [1,1,2] and [2] give {1: 1, 2: 2}.
                uses[item] = uses.TryGetValue(item, out var count) ? count + 1 : 1;
            }
        }
        // Items that no recipe lists have no key, so callers must read a missing id as zero uses.
        return uses;
    }
}
