// Stand-in for Il2CppSystem.Collections.Generic (the game's List and Dictionary as the interop
// assembly wraps them): the members the plug-in and the game stand-in use, kept in managed memory.
namespace Il2CppSystem.Collections.Generic;

public class List<T>
{
    private readonly System.Collections.Generic.List<T> _items = new();
    public int Count => _items.Count;
    public T this[int index] { get => _items[index]; set => _items[index] = value; }
    public void Add(T item) => _items.Add(item);
}

public class Dictionary<TKey, TValue> where TKey : notnull
{
    private readonly System.Collections.Generic.Dictionary<TKey, TValue> _entries = new();
    public int Count => _entries.Count;
    public TValue this[TKey key] { get => _entries[key]; set => _entries[key] = value; }
    public void Add(TKey key, TValue value) => _entries.Add(key, value);
    public bool TryGetValue(TKey key, out TValue value) => _entries.TryGetValue(key, out value!);
    public System.Collections.Generic.IEnumerable<TValue> Values => _entries.Values;
}
