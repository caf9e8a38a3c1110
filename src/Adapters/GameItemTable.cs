/*
 * Builds the item pickers' catalog from the game's ConfigManager tables. Each item row becomes a
 * CatalogItem with English and Chinese names, an icon, its category, weight, price and how many
 * shipped recipes use it as a material. Each positive ItemCategory becomes a two-language category
 * name. Read caches its result only once it finds at least one item, so calls made before the
 * game's data exists return empty lists and try again on the next call.
 */
using GameCore.HotUpdate;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
///   The item pickers' lists: the items from the same table the game's
///   Excel importer fills from item.xlsx (id, names, icon, category),
///   the shipped recipes down to the parts every one of them uses, and
///   the categories' names. The names and the categories are read for
///   both languages.
/// </summary>
internal sealed class GameItemTable
{
    private readonly Action<string> _log;

    /// <summary>Read once, after the game's configuration data is there.</summary>
    private (IReadOnlyList<CatalogItem> Items, IReadOnlyList<CategoryName> Categories)? _read;

    /// <summary>Loaded once.</summary>
    private ExiledToolkit.Web.IconIndex? _icons;

    /// <summary>Each item's name by id, for naming a recipe's parts; built on first use.</summary>
    private Dictionary<int, Description>? _names;

    /// <summary>Set when the shipped recipes have said they cannot be read.</summary>
    private bool _hasReportedRecipes;

    internal GameItemTable(Action<string> log) => _log = log;

    internal (IReadOnlyList<CatalogItem> Items, IReadOnlyList<CategoryName> Categories) Read()
    {
        if (_read is { } read) return read;

        ConfigManager? config = ExiledToolkit.Game.GameSingleton.Existing<ConfigManager>();
        var dictionary = config?._Config_Item_Dict;
        // Before the ConfigManager or its item table exists, an empty result is returned and
        // nothing is cached.
        if (config is null || dictionary is null) return (Array.Empty<CatalogItem>(), Array.Empty<CategoryName>());

        // Icons load on the first call that finds the item table, and they are kept even if that
        // call ends up with no items.
        _icons ??= LoadIcons();
        IReadOnlyDictionary<int, int> recipeUses = RecipeUses(config);

        var items = new List<CatalogItem>();
        foreach (Config_Item? row in dictionary.Values)
        {
            if (row is null) continue;

            string? english = ExiledToolkit.Game.GameNames.Translate(config, row.ItemName, LanguageType.English);
            // Chinese falls back to the row's local name; an item with no name in either language
            // is left out.
            string? chinese = ExiledToolkit.Game.GameNames.Translate(config, row.ItemName, LanguageType.Chinese)
                              ?? ExiledToolkit.Game.GameNames.NonEmpty(row.ItemName_Local);
            if (english is null && chinese is null) continue;

            // WebIcon is preferred, and Icon is used only when WebIcon is empty.
            string? icon = ExiledToolkit.Game.GameNames.NonEmpty(row.WebIcon)
                           ?? ExiledToolkit.Game.GameNames.NonEmpty(row.Icon);
            // Each language borrows the other's name when its own is missing, so both sides of the
            // Description are always set.
            items.Add(new CatalogItem(
                row.ID,
                new Description(english ?? chinese!, chinese ?? english!),
                _icons.Resolve(icon),
                row.Category)
            {
                Grams = row.weight,
                Price = row.price,
                RecipeUses = recipeUses.TryGetValue(row.ID, out int uses) ? uses : 0
            });
        }

        // An empty item list is returned without caching it and without reading the categories.
        if (items.Count == 0) return (items, Array.Empty<CategoryName>());

        _read = (items, Categories(config));
        _log($"{items.Count} items read for the item pickers");
        return (items, _read.Value.Categories);
    }

    /// <summary>An item's name, for naming one of a recipe's parts.</summary>
    internal Description NameOf(int id)
    {
        IReadOnlyList<CatalogItem> items = Read().Items;
        // The lookup is built from the first non-empty Read and then kept; until then every name
        // falls back below.
        _names ??= items.Count > 0 ? items.ToDictionary(item => item.Id, item => item.Name) : null;

        // An unknown id, or any id before items are read, shows as its number, for example 1203 as
        // "#1203" in both languages.
        return _names is not null && _names.TryGetValue(id, out Description name)
            ? name
            : new Description("#" + id, "#" + id);
    }

    /// <summary>The shipped recipes, each one's product and materials, for checking a recipe list against them.</summary>
    internal IReadOnlyList<GameRecipe> Recipes()
    {
        var dictionary = ExiledToolkit.Game.GameSingleton.Existing<ConfigManager>()?._Config_ProductionList_Dict;
        if (dictionary is null) return Array.Empty<GameRecipe>();

        try
        {
            var recipes = new List<GameRecipe>();
            foreach (Config_ProductionList? row in dictionary.Values)
            {
                // Rows without a material list are skipped, while a row without a product list
                // keeps an empty product array.
                if (row?.MaterialList is null) continue;
                recipes.Add(new GameRecipe(Ids(row.ProductID), Ids(row.MaterialList)));
            }

            return recipes;
        }
        catch (Exception error)
        {
            // The failure is logged once per instance; later failures return the empty list
            // silently.
            if (!_hasReportedRecipes) _log($"the recipes could not be read, so recipe lists are not checked against them: {error.Message}");
            _hasReportedRecipes = true;
            return Array.Empty<GameRecipe>();
        }
    }

    private static int[] Ids(Il2CppSystem.Collections.Generic.List<int>? list)
    {
        if (list is null) return Array.Empty<int>();
        var ids = new int[list.Count];
        // Copies the Il2Cpp list element by element into a new managed array.
        for (var i = 0; i < ids.Length; i++) ids[i] = list[i];
        return ids;
    }

    /// <summary>
    ///   How many shipped recipes each thing is a part of, read from
    ///   the same table the game's Excel importer fills from
    ///   productionlist.xlsx.
    /// </summary>
    private IReadOnlyDictionary<int, int> RecipeUses(ConfigManager config)
    {
        var dictionary = config._Config_ProductionList_Dict;
        if (dictionary is null) return new Dictionary<int, int>();

        try
        {
            var recipes = new List<int[]>();
            foreach (Config_ProductionList? row in dictionary.Values)
            {
                Il2CppSystem.Collections.Generic.List<int>? materials = row?.MaterialList;
                if (materials is null) continue;

                var ids = new int[materials.Count];
                for (var i = 0; i < ids.Length; i++) ids[i] = materials[i];
                recipes.Add(ids);
            }

            // Only materials are passed on, so being a recipe's product does not count toward an
            // item's recipe uses.
            return GameItems.RecipeUses(recipes);
        }
        catch (Exception error)
        {
            // Unlike in Recipes, this is logged on every failed call, and the items then show zero
            // recipe uses.
            _log($"the recipes could not be read, so the item pickers do not say which items recipes use: {error.Message}");
            return new Dictionary<int, int>();
        }
    }

    private static IReadOnlyList<CategoryName> Categories(ConfigManager config) =>
        ((ItemCategory[])Enum.GetValues(typeof(ItemCategory)))
        .Where(category => (int)category > 0)
        .Select(category =>
        {
            // The key is built from the category's number, for example category 3 reads
            // ConstantText_Text_ItemType3. English falls back to a label made from the enum name,
            // and Chinese falls back to English.
            var key = $"ConstantText_Text_ItemType{(int)category}";
            string fallback = Wording.LabelFromKey(category.ToString());
            string english = ExiledToolkit.Game.GameNames.Translate(config, key, LanguageType.English) ?? fallback;

            return new CategoryName(
                (int)category,
                new Description(
                    english,
                    ExiledToolkit.Game.GameNames.Translate(config, key, LanguageType.Chinese) ?? english));
        })
        .ToList();

    /// <summary>
    ///   The items' icons; without any, the item pickers show names only.
    /// </summary>
    private ExiledToolkit.Web.IconIndex LoadIcons()
    {
        // Blocks until the icon scan finishes; an empty index is logged with the scanned folder
        // and still used.
        var (index, folder) = ExiledToolkit.Web.WebIcons.StartScan().Result;
        if (index.Count == 0) _log($"no item icons, the item pickers show names only: {folder}");
        return index;
    }
}
