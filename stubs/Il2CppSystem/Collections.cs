// Stand-in for Il2CppSystem (the game's Object, List and Dictionary as the interop assembly wraps
// them): the members the plug-in and the game stand-in use. Objects live in IL2CPP memory, in the
// classes the game registered (Il2CppRegistry); a List keeps its items in an _items array up to
// _size, a Dictionary its entries (hashCode, next, key, value; a free one has hashCode -1) in an
// _entries array up to _count, as the game's mscorlib does.
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.InteropTypes;
using System.Runtime.CompilerServices;

namespace Il2CppSystem
{
    public class Object : Il2CppObjectBase
    {
        public Object(nint pointer) : base(pointer) { }

        /// <summary>A new object of the class the game has for this interop type.</summary>
        protected Object(Type own) : base(IL2CPP.il2cpp_object_new(Il2CppRegistry.ClassFor(own))) { }

        protected T Get<T>([CallerMemberName] string field = "") => (T)Il2CppRegistry.Load(typeof(T), Il2CppRegistry.FieldAt(Pointer, field))!;
        protected void Set<T>(T value, [CallerMemberName] string field = "") => Il2CppRegistry.Store(typeof(T), Il2CppRegistry.FieldAt(Pointer, field), value);

        /// <summary>The array field, grown (to twice its length, at least 4) when it has no room for count elements.</summary>
        protected unsafe nint Room(string field, int count)
        {
            var array = Get<nint>(field);
            var length = (int)IL2CPP.il2cpp_array_length(array);
            if (count <= length) return array;
            var arrayClass = IL2CPP.il2cpp_class_from_type(IL2CPP.il2cpp_field_get_type(IL2CPP.il2cpp_class_get_field_from_name(IL2CPP.il2cpp_object_get_class(Pointer), field)));
            var grown = Il2CppRegistry.NewArray(arrayClass, Math.Max(4, 2 * length));
            if (array != 0) Buffer.MemoryCopy((void*)(array + Il2CppRegistry.ArrayData), (void*)(grown + Il2CppRegistry.ArrayData), length * Size(array), length * Size(array));
            Set(grown, field);
            return grown;
        }

        protected static nint Element(nint array, int index) => array + Il2CppRegistry.ArrayData + index * Size(array);
        static int Size(nint array) => IL2CPP.il2cpp_array_element_size(IL2CPP.il2cpp_object_get_class(array));
    }
}

namespace Il2CppSystem.Collections.Generic
{
    public class List<T> : Object
    {
        public List() : base(typeof(List<T>)) { }
        public List(nint pointer) : base(pointer) { }

        public int Count => Get<int>("_size");

        public T this[int index]
        {
            get => (T)Il2CppRegistry.Load(typeof(T), At(index))!;
            set => Il2CppRegistry.Store(typeof(T), At(index), value);
        }

        public void Add(T item)
        {
            var size = Count;
            Room("_items", size + 1);
            Set(size + 1, "_size");
            this[size] = item;
        }

        nint At(int index) => (uint)index < (uint)Count ? Element(Get<nint>("_items"), index) : throw new ArgumentOutOfRangeException(nameof(index));
    }

    public class Dictionary<TKey, TValue> : Object where TKey : notnull
    {
        public Dictionary() : base(typeof(Dictionary<TKey, TValue>)) { }
        public Dictionary(nint pointer) : base(pointer) { }

        public int Count => Entries().Count;

        public TValue this[TKey key]
        {
            get => TryGetValue(key, out var value) ? value : throw new KeyNotFoundException(key.ToString());
            set
            {
                if (Find(key) is { } entry) Il2CppRegistry.Store(typeof(TValue), entry + Layout().Value, value);
                else Add(key, value);
            }
        }

        public unsafe void Add(TKey key, TValue value)
        {
            if (Find(key) != null) throw new ArgumentException($"{key} is already in the dictionary");
            var count = Get<int>("_count");
            var entry = Element(Room("_entries", count + 1), count);
            *(int*)entry = key.GetHashCode() & int.MaxValue;
            *(int*)(entry + 4) = -1;
            Il2CppRegistry.Store(typeof(TKey), entry + Layout().Key, key);
            Il2CppRegistry.Store(typeof(TValue), entry + Layout().Value, value);
            Set(count + 1, "_count");
        }

        /// <summary>Frees the key's entry: its hashCode becomes -1 and the slot stays counted in _count.</summary>
        public unsafe bool Remove(TKey key)
        {
            if (Find(key) is not { } entry) return false;
            *(int*)entry = -1;
            return true;
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            var entry = Find(key);
            value = entry is { } at ? (TValue)Il2CppRegistry.Load(typeof(TValue), at + Layout().Value)! : default!;
            return entry != null;
        }

        public IEnumerable<TValue> Values => Entries().Select(entry => (TValue)Il2CppRegistry.Load(typeof(TValue), entry + Layout().Value)!).ToList();

        nint? Find(TKey key) => Entries().Cast<nint?>().FirstOrDefault(entry => key.Equals(Il2CppRegistry.Load(typeof(TKey), entry!.Value + Layout().Key)));

        /// <summary>The live entries, in the order they were added.</summary>
        unsafe System.Collections.Generic.List<nint> Entries()
        {
            var entries = Get<nint>("_entries");
            var live = new System.Collections.Generic.List<nint>();
            for (var index = 0; index < Get<int>("_count"); index++)
                if (*(int*)Element(entries, index) >= 0) live.Add(Element(entries, index));
            return live;
        }

        /// <summary>Where key and value sit in an entry, as the game's entry class lays them out.</summary>
        (int Key, int Value) Layout()
        {
            var entry = IL2CPP.il2cpp_class_get_element_class(IL2CPP.il2cpp_class_from_type(IL2CPP.il2cpp_field_get_type(
                IL2CPP.il2cpp_class_get_field_from_name(IL2CPP.il2cpp_object_get_class(Pointer), "_entries"))));
            int At(string field) => (int)IL2CPP.il2cpp_field_get_offset(IL2CPP.il2cpp_class_get_field_from_name(entry, field));
            return (At("key") - At("hashCode"), At("value") - At("hashCode"));
        }
    }
}
