/*
 * Stores the first value seen for each setting, keyed by its id text, and returns it on every
 * later call.
 */
namespace ModManager.Core;

public sealed class StartValues
{
    private readonly Dictionary<string, string> _values = new();

    public string Remember(SettingId id, string current)
    {
        var key = id.ToString();
        if (_values.TryGetValue(key, out var remembered)) return remembered;
        _values[key] = current;
        return current;
    }
}
