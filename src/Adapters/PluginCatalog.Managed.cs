/*
 * Reads what the catalog learns from each mod's own files and config: what each dll holds, its
 * hash, the off-folder scan, declared info and relations, and a loaded mod's settings with their
 * kinds, allowed values and display hints. Every file result is cached for the session, keyed by
 * the mod's start path, while the read itself goes to CurrentPath, so a dll moved this session is
 * found where it is now. Display attributes are read by reflection, because each mod carries its
 * own copy of the attribute class. Failures that would recur on every rebuild go through
 * ReportOnce.
 */
using BepInEx.Configuration;
using ModManager.Core;
using System.Reflection;

namespace ModManager.Adapters;

internal sealed partial class PluginCatalog
{
    // What the mod's own file declares, for the dependency checks (ADR 0115), read from
    // its dll once per session (ADR 0100).
    private IReadOnlyList<DeclaredRelation> DeclaredOf(string guid)
    {
        // With no start path there is nothing to read, so the mod declares no relations.
        if (StartPathOf(guid) is not { } path)
        {
            return [];
        }
        // A dll may hold several plugins; only the one with this guid counts.
        return FilesOf(path).FirstOrDefault(plugin => plugin.Guid == guid)?.Relations ?? [];
    }

    // The mods found in the off folders the first time this is asked, minus any that
    // are loaded, one per guid. Cached: built once per session (ADR 0053).
    private IReadOnlyList<(string Path, PluginFile Plugin)> OffAtStart()
    {
        // Scanned once. A dll dropped into an off folder later this session is not listed; moves
        // made this session are followed through _moves instead.
        if (_offAtStart is not null)
        {
            return _offAtStart;
        }
        // Off folders that do not exist are skipped, and every subfolder is searched. Each dll
        // adds one pair per plugin it holds.
        List<(string Path, PluginFile Plugin)> found = [.. folders.OffFolders.Where(Directory.Exists)
            .SelectMany(folder => Directory.EnumerateFiles(folder, "*.dll", SearchOption.AllDirectories))
            .SelectMany(path => FilesOf(path).Select(plugin => (path, plugin)))];
        // Guids the chainloader loaded this session are dropped, so a mod never gets both a loaded
        // row and an off row.
        HashSet<string> loaded = Plugins().Select(plugin => plugin.Metadata.GUID).ToHashSet();
        // When several off dlls share a guid, the first found wins, in off-folder order and then
        // file enumeration order.
        _offAtStart = [.. found.Where(off => !loaded.Contains(off.Plugin.Guid))
            .GroupBy(off => off.Plugin.Guid).Select(group => group.First())];
        return _offAtStart;
    }

    // Every mod dll whose file could be hashed, at the path it is at now, one per hash.
    public IReadOnlyList<(string Path, string Hash)> Dlls() =>
        [.. Plugins().Select(plugin => plugin.Metadata.GUID)
            .Concat(OffAtStart().Select(off => off.Plugin.Guid))
            .Distinct()
            .Select(guid => (Path: StartPathOf(guid), Hash: HashOf(guid)))
            .Where(dll => dll.Path is not null && dll.Hash is not null)
            .Select(dll => (Path: CurrentPath(dll.Path!), Hash: dll.Hash!))
            .GroupBy(dll => dll.Hash).Select(group => group.First())];

    // The path a mod's dll started this session at: where it was loaded from, or where
    // it was found switched off.
    private string? StartPathOf(string guid)
        => Find(guid)?.Location
           ?? OffAtStart().Where(off => off.Plugin.Guid == guid).Select(off => off.Path).FirstOrDefault();

    // Where a dll is now, after the moves made this session (ADR 0121).
    private string CurrentPath(string startPath)
        => _moves.TryGetValue(startPath, out string? now) ? now : startPath;

    /// <summary>
    /// Gives ModInfo.None when there is no location or the dll holds no plugin with this guid.
    /// </summary>
    private ModInfo InfoOf(string guid, string? location)
    {
        if (location is not null
            && FilesOf(location).FirstOrDefault(plugin => plugin.Guid == guid) is { } file)
        {
            return Info(file);
        }
        return ModInfo.None;
    }

    // The Mods screen info a mod declares; the parts that could not be used are logged once.
    private ModInfo Info(PluginFile plugin)
    {
        // KeyNames lets the reader recognise key names. Every ignored part is logged under its own
        // key, once.
        ModInfoRead read = ModInfoReader.Read(plugin.Metadata, KeyNames);
        foreach (string note in read.Ignored)
        {
            ReportOnce(plugin.Guid + "/info/" + note, "ignored part of the Mods screen info of " + plugin.Guid + ": " + note);
        }
        return read.Info;
    }

    // The plugins a dll holds, read once per session from where it is now.
    private IReadOnlyList<PluginFile> FilesOf(string path)
    {
        // Keyed by the path the caller gives, usually a start path. The read goes to CurrentPath,
        // so the first call after a move reads the dll at its new place.
        if (_files.TryGetValue(path, out IReadOnlyList<PluginFile>? files))
        {
            return files;
        }
        try
        {
            files = PluginFileReader.Read(CurrentPath(path));
        }
        catch (Exception ex)
        {
            ReportOnce(path, "could not read " + path + ": " + ex.Message);
            // A failed read is cached as an empty list, so the file is not retried and the mod
            // simply shows no plugin data from it.
            files = [];
        }
        _files[path] = files;
        return files;
    }

    // The hash of a mod's dll, which tells which release it is; null when it cannot be read.
    internal string? HashOf(string guid)
    {
        // With no start path there is no file to hash.
        if (StartPathOf(guid) is not { } path)
        {
            return null;
        }
        // A cached null, from an earlier failed read, is returned as well, so the file is opened
        // at most once per session.
        if (_hashes.TryGetValue(path, out string? hash))
        {
            return hash;
        }
        try
        {
            using FileStream stream = File.OpenRead(CurrentPath(path));
            // Read from the current path, so after an uninstall this hashes the trash copy.
            hash = Sha256Text.Of(stream);
        }
        catch (Exception ex)
        {
            ReportOnce(path + "/hash", "could not read " + path + " to know which release it is: " + ex.Message);
            hash = null;
        }
        _hashes[path] = hash;
        return hash;
    }

    // The settings of a loaded mod, read from its config entries (ADR 0052). What is
    // wrong with an entry is logged once per mod per session, not per frame.
    private IEnumerable<FoundSetting> Found(string guid, ConfigFile config, Assembly assembly)
    {
        // Each entry is read inside its own try, so one bad entry only hides itself, and its
        // failure is logged once under guid and definition.
        List<FoundSetting> settings = [];
        foreach (ConfigEntryBase entry in config.Values)
        {
            try
            {
                (FoundSetting setting, IReadOnlyList<string> notes) = Read(entry);
                // A list with known list items carries which of them this mod can act on
                // (ADR 0134): the facts the mod asked for are read here once per mod.
                if (setting.Kind is SettingKind.ItemList or SettingKind.ItemCounts or SettingKind.EntryList)
                {
                    // Only list-kind settings ask _answers; the last argument says whether it is
                    // an entry list.
                    setting = setting with
                    {
                        Answer = _answers.For(guid, assembly, setting.Section, setting.Key, setting.Kind is SettingKind.EntryList)
                    };
                }
                settings.Add(setting);
                // Each note gets its own key, so separate problems with one setting are each
                // logged once.
                foreach (string note in notes)
                {
                    ReportOnce(guid + "/" + entry.Definition + "/" + note, "the setting "
                        + entry.Definition + " of " + guid + ": " + note);
                }
            }
            catch (Exception ex)
            {
                ReportOnce(guid + "/" + entry.Definition,
                    "could not read the setting " + entry.Definition + " of " + guid + ", so it is not shown: " + ex.Message);
            }
        }
        // Show rules and links that name a line the mod does not have are logged too (ADR 0131).
        foreach (string note in ShowRules.Problems(settings).Concat(ModList.LinkProblems(settings)))
        {
            // Show-rule and link problems are checked over the whole list, after every entry has
            // been read.
            ReportOnce(guid + "/show/" + note, "in " + guid + ", " + note);
        }
        // Recipes are read only where a settings line asks for their check (ADR 0128).
        return RecipeClash.IsNeeded(settings)
            ? RecipeClash.Check(settings, items.Recipes(), items.NameOf)
            : settings;
    }

    private static (FoundSetting Setting, IReadOnlyList<string> Notes) Read(ConfigEntryBase entry)
    {
        ConfigDescription? description = entry.Description;
        // Tags the reader cannot use become notes, which Found logs.
        SettingTagsRead tags = SettingTags.Read(description?.Tags);
        List<string> notes = [.. tags.Ignored];
        // The kind comes from the value type, the declared allowed values and the known key names.
        SettingKind kind = SettingKinds.Classify(
            entry.SettingType, AcceptableOf(description?.AcceptableValues, entry.SettingType), KeyNames);
        // A control the mod asked for in its tags may change the kind; a note explains a request
        // that could not be honoured.
        if (tags.Control is { } wanted)
        {
            (SettingKind adjusted, string? note) = SettingKinds.WithControl(
                entry.SettingType, kind, wanted, tags.Rules, tags.Entry);
            kind = adjusted;
            if (note is not null) { notes.Add(note); }
        }
        // Both the default and the current value are kept as strings in the config's own TOML
        // form.
        string defaultValue = TomlTypeConverter.ConvertToString(entry.DefaultValue, entry.SettingType);
        // How the game is told about a change to this setting (ADR 0128): live while the
        // mod's own plugin watches this very entry, a change the next start otherwise.
        ApplyMode applyMode = ApplyModes.ForSetting(description?.Tags,
            global::ExiledToolkit.LiveSettings.IsWatched(entry));
        // Hidden, name, order and read-only come from the ConfigurationManager attributes;
        // the rest from the tags the mod itself wrote.
        Hints hints = HintsOf(description?.Tags) with
        {
            IsAdvanced = tags.IsAdvanced || IsAdvancedByAttributes(description?.Tags),
            ShowWhen = tags.ShowWhen, ChoiceZh = tags.ChoiceZh, ChoicePreview = tags.ChoicePreview,
            Makes = tags.Makes, ReturnsOf = tags.ReturnsOf
        };
        // A world rule carries the state of the game world it applies to.
        WorldState? world = tags.IsWorldRule
            ? WorldAccess.StateOf(entry) : null;
        // World is set only for settings tagged as world rules.
        return (new FoundSetting(entry.Definition.Section, entry.Definition.Key,
            description?.Description ?? "", kind, defaultValue, entry.GetSerializedValue(), hints, applyMode)
            { World = world }, notes);
    }

    // The allowed values a config entry declares, in the strict types' own string
    // form - a fixed list or a number range (ADR 0051). Custom acceptable-value
    // types have no known members to read and fall back to Any.
    private static Acceptable AcceptableOf(AcceptableValueBase? acceptable, Type settingType)
    {
        // No declared values means any value is accepted.
        if (acceptable is null)
        {
            return new Acceptable.Any();
        }
        Type type = acceptable.GetType();
        // Found by property name, so any acceptable-value type with both MinValue and MaxValue
        // properties counts as a range. For example, a range of 1 to 10 becomes Range(1, 10) as
        // doubles. A throw from the conversion is caught per entry in Found.
        object? low = type.GetProperty("MinValue")?.GetValue(acceptable);
        if (low is not null && type.GetProperty("MaxValue")?.GetValue(acceptable) is { } high)
        {
            return new Acceptable.Range(Convert.ToDouble(low, System.Globalization.CultureInfo.InvariantCulture),
                Convert.ToDouble(high, System.Globalization.CultureInfo.InvariantCulture));
        }
        // A list type's values are turned into the same string form as the setting's value, so the
        // screen can compare them as text.
        if (type.GetProperty("AcceptableValues")?.GetValue(acceptable) is System.Collections.IEnumerable values)
        {
            return new Acceptable.Values(
                [.. values.Cast<object>().Select(value => TomlTypeConverter.ConvertToString(value, settingType))]);
        }
        return new Acceptable.Any();
    }

    // How a config entry is shown, from the ConfigurationManagerAttributes object a mod
    // has placed among its tags (ADR 0051): hidden, display name, order, read-only. The
    // attribute class is the mod's own copy, so its members are read by name, and a
    // member that is not there keeps its default.
    private static Hints HintsOf(object?[]? tags)
    {
        // A setting with no attribute object among its tags gets Hints.None.
        object? attribute = AttributesOf(tags);
        if (attribute is null)
        {
            return Hints.None;
        }
        // A missing or non-int Order counts as 0.
        int order = Member(attribute, "Order") is int value ? value : 0;
        // Only Browsable equal to false hides a setting, and only ReadOnly equal to true makes it
        // read-only; a missing member leaves the default.
        return new Hints(
            Member(attribute, "Browsable") is false,
            Member(attribute, "DispName") as string, order,
            Member(attribute, "ReadOnly") is true);
    }

    // Whether the mod marked the setting as one only those who asked for it need to see
    // (ADR 0051): the same attribute object the names are read from. Nothing marked is not advanced.
    private static bool IsAdvancedByAttributes(object?[]? tags) =>
        AttributesOf(tags) is { } attribute && Member(attribute, "IsAdvanced") is true;

    // The ConfigurationManager attribute object among a configuration entry's tags, by its
    // type name: each mod brings its own copy of that class.
    private static object? AttributesOf(object?[]? tags) => tags?.FirstOrDefault(
        tag => tag is not null && tag.GetType().Name.Contains("ConfigurationManagerAttributes"));

    // A field or property of the attribute object by name, or null when it is not there.
    private static object? Member(object owner, string name)
    {
        // Tries a field first, then a property, public or not. A member that exists but holds null
        // cannot be told apart from one that is missing.
        Type type = owner.GetType();
        const System.Reflection.BindingFlags any = System.Reflection.BindingFlags.Public
                                                   | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic;
        return type.GetField(name, any)?.GetValue(owner) ?? type.GetProperty(name, any)?.GetValue(owner);
    }

    // A failure that can come back every frame is logged once per key per session.
    private void ReportOnce(string key, string message)
    {
        // HashSet.Add is false for a key already seen, so a repeat is dropped.
        if (_reportedFailures.Add(key))
        {
            log(message);
        }
    }

    /// <summary>
    /// The names of Unity's KeyCode values, built once and given to the info reader and the setting
    /// classifier.
    /// </summary>
    private static readonly string[] KeyNames = Enum.GetNames<UnityEngine.KeyCode>();
}
