// Stand-in for BepInEx.Configuration: a ConfigFile that really reads and writes its .cfg file in
// BepInEx's format, its entries with their descriptions and acceptable values, and the TOML value
// converter.
using System.Collections;
using System.Globalization;
using System.Text;
using BepInEx.Logging;

namespace BepInEx.Configuration;

public class ConfigDefinition : IEquatable<ConfigDefinition>
{
    /// <summary>
    /// This stub takes any section and key, whereas BepInEx's ConfigDefinition throws on leading or
    /// trailing whitespace and on characters such as '=', '[', ']', quotes, tabs or newlines.
    /// </summary>
    public ConfigDefinition(string section, string key) => (Section, Key) = (section, key);
    public string Section { get; }
    public string Key { get; }
    public bool Equals(ConfigDefinition? other) => other != null && Section == other.Section && Key == other.Key;
    public override bool Equals(object? obj) => Equals(obj as ConfigDefinition);
    public override int GetHashCode() => HashCode.Combine(Section, Key);
    public override string ToString() => Section + "." + Key;
}

public class ConfigDescription
{
    public ConfigDescription(string description, AcceptableValueBase? acceptableValues = null, params object[] tags)
        => (Description, AcceptableValues, Tags) = (description, acceptableValues, tags);
    public string Description { get; }
    public AcceptableValueBase? AcceptableValues { get; }
    public object[] Tags { get; }
    public static ConfigDescription Empty { get; } = new("");
}

public abstract class AcceptableValueBase
{
    protected AcceptableValueBase(Type valueType) => ValueType = valueType;
    public Type ValueType { get; }
    public abstract object Clamp(object value);
    public abstract bool IsValid(object value);
    public abstract string ToDescriptionString();
}

public class AcceptableValueRange<T> : AcceptableValueBase where T : IComparable
{
    /// <summary>
    /// This stub accepts any pair of bounds, whereas BepInEx throws if either bound is null or the
    /// minimum is greater than the maximum.
    /// </summary>
    public AcceptableValueRange(T minValue, T maxValue) : base(typeof(T)) => (MinValue, MaxValue) = (minValue, maxValue);
    public virtual T MinValue { get; }
    public virtual T MaxValue { get; }
    public override object Clamp(object value) =>
        MinValue.CompareTo(value) > 0 ? MinValue : MaxValue.CompareTo(value) < 0 ? MaxValue : value;
    public override bool IsValid(object value) => MinValue.CompareTo(value) <= 0 && MaxValue.CompareTo(value) >= 0;
    public override string ToDescriptionString() => $"# Acceptable value range: From {MinValue} to {MaxValue}";
}

public class AcceptableValueList<T> : AcceptableValueBase where T : IEquatable<T>
{
    /// <summary>
    /// This stub accepts a null or empty list, whereas BepInEx throws unless at least one
    /// acceptable value is given.
    /// </summary>
    public AcceptableValueList(params T[] acceptableValues) : base(typeof(T)) => AcceptableValues = acceptableValues;
    public virtual T[] AcceptableValues { get; }
    public override object Clamp(object value) => IsValid(value) ? value : AcceptableValues[0];
    public override bool IsValid(object value) => value is T typed && AcceptableValues.Any(each => each.Equals(typed));
    public override string ToDescriptionString() => "# Acceptable values: " + string.Join(", ", AcceptableValues.Select(value => value.ToString()));
}

public sealed class SettingChangedEventArgs : EventArgs
{
    public SettingChangedEventArgs(ConfigEntryBase changedSetting) => ChangedSetting = changedSetting;
    public ConfigEntryBase ChangedSetting { get; }
}

public abstract class ConfigEntryBase
{
    protected internal ConfigEntryBase(ConfigFile configFile, ConfigDefinition definition, Type settingType, object? defaultValue, ConfigDescription? configDescription)
    {
        ConfigFile = configFile;
        Definition = definition;
        SettingType = settingType;
        Description = configDescription ?? ConfigDescription.Empty;
        DefaultValue = defaultValue;
    }

    public ConfigFile ConfigFile { get; }
    public ConfigDefinition Definition { get; }
    public ConfigDescription Description { get; }
    public Type SettingType { get; }
    public object? DefaultValue { get; }
    public abstract object? BoxedValue { get; set; }

    public string GetSerializedValue() => TomlTypeConverter.ConvertToString(BoxedValue, SettingType);

    /// <summary>A value that can't be read is logged and ignored, as BepInEx does.</summary>
    public void SetSerializedValue(string value)
    {
        try { BoxedValue = TomlTypeConverter.ConvertToValue(value, SettingType); }
        catch (Exception e) { Logger.Log(LogLevel.Warning, $"Config value of setting \"{Definition}\" could not be parsed and will be ignored. Reason: {e.Message}; Value: {value}"); }
    }

    protected T ClampValue<T>(T value) => Description.AcceptableValues != null ? (T)Description.AcceptableValues.Clamp(value!) : value;

    protected void OnSettingChanged(object sender) => ConfigFile.OnSettingChanged(sender, this);

    internal void WriteDescription(StringBuilder text)
    {
        if (!string.IsNullOrEmpty(Description.Description)) text.AppendLine("## " + Description.Description.Replace("\n", "\n## "));
        text.AppendLine("# Setting type: " + SettingType.Name);
        text.AppendLine("# Default value: " + TomlTypeConverter.ConvertToString(DefaultValue, SettingType));
        // For an enum marked [Flags], BepInEx also writes a line saying that several values may be
        // set at once, separated by commas; this stub writes no such line.
        if (Description.AcceptableValues != null) text.AppendLine(Description.AcceptableValues.ToDescriptionString());
        else if (SettingType.IsEnum) text.AppendLine("# Acceptable values: " + string.Join(", ", Enum.GetNames(SettingType)));
    }
}

public sealed class ConfigEntry<T> : ConfigEntryBase
{
    private T _typedValue;

    internal ConfigEntry(ConfigFile configFile, ConfigDefinition definition, T defaultValue, ConfigDescription? configDescription)
        : base(configFile, definition, typeof(T), defaultValue, configDescription)
    {
        _typedValue = defaultValue;
        SettingChanged += (_, _) => { };
    }

    public event EventHandler SettingChanged;

    public T Value
    {
        get => _typedValue;
        set
        {
            value = ClampValue(value);
            if (Equals(_typedValue, value)) return;
            _typedValue = value;
            SettingChanged(this, EventArgs.Empty);
            OnSettingChanged(this);
        }
    }

    public override object? BoxedValue { get => Value; set => Value = (T)value!; }
}

public class ConfigFile : IDictionary<ConfigDefinition, ConfigEntryBase>
{
    private readonly BepInPlugin? _owner;
    private readonly Dictionary<ConfigDefinition, ConfigEntryBase> _entries = new();
    private readonly Dictionary<ConfigDefinition, string> _orphans = new();

    public ConfigFile(string configPath, bool saveOnInit) : this(configPath, saveOnInit, null) { }

    public ConfigFile(string configPath, bool saveOnInit, BepInPlugin? ownerMetadata)
    {
        ConfigFilePath = Path.GetFullPath(configPath);
        _owner = ownerMetadata;
        if (File.Exists(ConfigFilePath)) Reload();
        else if (saveOnInit) Save();
    }

    public string ConfigFilePath { get; }
    public bool SaveOnConfigSet { get; set; } = true;
    public event EventHandler<SettingChangedEventArgs>? SettingChanged;

    /// <summary>Not BepInEx's: the value Save writes for an entry that a host holds at another value for now (null: its own).</summary>
    public static Func<ConfigEntryBase, string?>? SavedValue { get; set; }

    public ConfigEntry<T> Bind<T>(string section, string key, T defaultValue, string description) =>
        Bind(section, key, defaultValue, new ConfigDescription(description));

    /// <summary>
    /// This stub binds any T, whereas BepInEx throws here when TomlTypeConverter has no converter
    /// for T; in this stub such a value is written with ToString, and on reading back it fails to
    /// parse, so it is logged and ignored.
    /// </summary>
    public ConfigEntry<T> Bind<T>(string section, string key, T defaultValue, ConfigDescription? configDescription = null)
    {
        var definition = new ConfigDefinition(section, key);
        lock (_entries)
        {
            if (_entries.TryGetValue(definition, out var existing)) return (ConfigEntry<T>)existing;
            var entry = new ConfigEntry<T>(this, definition, defaultValue, configDescription);
            _entries[definition] = entry;
            if (_orphans.Remove(definition, out var saved)) entry.SetSerializedValue(saved);
            if (SaveOnConfigSet) Save();
            return entry;
        }
    }

    /// <summary>Reads the file again: values of bound entries are set, the rest kept for a later Bind.</summary>
    public void Reload()
    {
        lock (_entries)
        {
            var section = "";
            foreach (var raw in File.ReadAllLines(ConfigFilePath))
            {
                var line = raw.Trim();
                if (line.Length == 0 || line.StartsWith('#')) continue;
                if (line.StartsWith('[') && line.EndsWith(']')) { section = line[1..^1].Trim(); continue; }
                var equals = line.IndexOf('=');
                if (equals < 0) continue;
                var definition = new ConfigDefinition(section, line[..equals].Trim());
                var value = line[(equals + 1)..].Trim();
                if (_entries.TryGetValue(definition, out var entry)) entry.SetSerializedValue(value);
                else _orphans[definition] = value;
            }
        }
    }

    public void Save()
    {
        lock (_entries)
        {
            var text = new StringBuilder();
            if (_owner != null)
            {
                text.AppendLine($"## Settings file was created by plugin {_owner.Name} v{_owner.Version}");
                text.AppendLine($"## Plugin GUID: {_owner.GUID}");
                text.AppendLine();
            }
            var all = _entries.Select(pair => (pair.Key, Entry: (ConfigEntryBase?)pair.Value, Value: SavedValue?.Invoke(pair.Value) ?? pair.Value.GetSerializedValue()))
                .Concat(_orphans.Select(pair => (pair.Key, Entry: (ConfigEntryBase?)null, pair.Value)));
            foreach (var section in all.GroupBy(each => each.Key.Section).OrderBy(group => group.Key, StringComparer.Ordinal))
            {
                text.AppendLine($"[{section.Key}]");
                text.AppendLine();
                foreach (var (definition, entry, value) in section)
                {
                    entry?.WriteDescription(text);
                    text.AppendLine($"{definition.Key} = {value}");
                    text.AppendLine();
                }
            }
            Directory.CreateDirectory(Path.GetDirectoryName(ConfigFilePath)!);
            File.WriteAllText(ConfigFilePath, text.ToString(), new UTF8Encoding(true));
        }
    }

    internal void OnSettingChanged(object sender, ConfigEntryBase changedEntry)
    {
        SettingChanged?.Invoke(sender, new SettingChangedEventArgs(changedEntry));
        if (SaveOnConfigSet) Save();
    }

    public ConfigEntryBase this[ConfigDefinition key] { get { lock (_entries) return _entries[key]; } set => throw new InvalidOperationException("Directly setting a config entry is not supported"); }
    public ICollection<ConfigDefinition> Keys { get { lock (_entries) return _entries.Keys.ToList(); } }
    public ICollection<ConfigEntryBase> Values { get { lock (_entries) return _entries.Values.ToList(); } }
    public int Count { get { lock (_entries) return _entries.Count; } }
    public bool IsReadOnly => false;
    public void Add(ConfigDefinition key, ConfigEntryBase value) => throw new InvalidOperationException("Directly adding a config entry is not supported");
    public void Add(KeyValuePair<ConfigDefinition, ConfigEntryBase> item) => Add(item.Key, item.Value);
    public void Clear() { lock (_entries) _entries.Clear(); }
    public bool Contains(KeyValuePair<ConfigDefinition, ConfigEntryBase> item) { lock (_entries) return ((ICollection<KeyValuePair<ConfigDefinition, ConfigEntryBase>>)_entries).Contains(item); }
    public bool ContainsKey(ConfigDefinition key) { lock (_entries) return _entries.ContainsKey(key); }
    public void CopyTo(KeyValuePair<ConfigDefinition, ConfigEntryBase>[] array, int arrayIndex) { lock (_entries) ((ICollection<KeyValuePair<ConfigDefinition, ConfigEntryBase>>)_entries).CopyTo(array, arrayIndex); }
    public bool Remove(ConfigDefinition key) { lock (_entries) return _entries.Remove(key); }
    public bool Remove(KeyValuePair<ConfigDefinition, ConfigEntryBase> item) => Remove(item.Key);
    public bool TryGetValue(ConfigDefinition key, out ConfigEntryBase value) { lock (_entries) return _entries.TryGetValue(key, out value!); }
    public IEnumerator<KeyValuePair<ConfigDefinition, ConfigEntryBase>> GetEnumerator() { lock (_entries) return _entries.ToList().GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}

/// <summary>How values are written to and read from a .cfg file, as BepInEx writes them.</summary>
public static class TomlTypeConverter
{
    /// <summary>
    /// This stub writes any type it does not list with ToString, whereas BepInEx throws
    /// InvalidOperationException for a type it has no registered converter for.
    /// </summary>
    public static string ConvertToString(object? value, Type valueType) => value switch
    {
        null => "",
        string text => Escape(text),
        bool flag => flag ? "true" : "false",
        IFormattable number when !valueType.IsEnum => number.ToString(null, CultureInfo.InvariantCulture),
        _ => value.ToString() ?? "",
    };

    public static object ConvertToValue(string value, Type valueType)
    {
        if (valueType == typeof(string)) return Unescape(value);
        if (valueType == typeof(bool)) return bool.Parse(value);
        if (valueType.IsEnum) return Enum.Parse(valueType, value, true);
        if (typeof(IConvertible).IsAssignableFrom(valueType)) return Convert.ChangeType(value, valueType, CultureInfo.InvariantCulture);
        throw new InvalidOperationException($"Cannot convert from type {valueType}");
    }

    public static T ConvertToValue<T>(string value) => (T)ConvertToValue(value, typeof(T));

    private static string Escape(string text)
    {
        var escaped = new StringBuilder(text.Length);
        foreach (var c in text)
            escaped.Append(c switch { '\\' => "\\\\", '"' => "\\\"", '\n' => "\\n", '\r' => "\\r", '\t' => "\\t", '\0' => "\\0", _ => c.ToString() });
        return escaped.ToString();
    }

    private static string Unescape(string text)
    {
        var plain = new StringBuilder(text.Length);
        for (var i = 0; i < text.Length; i++)
        {
            if (text[i] != '\\' || i + 1 == text.Length) { plain.Append(text[i]); continue; }
            plain.Append(text[++i] switch { 'n' => '\n', 'r' => '\r', 't' => '\t', '0' => '\0', var other => other });
        }
        return plain.ToString();
    }
}
