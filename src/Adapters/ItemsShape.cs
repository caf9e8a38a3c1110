/*
 * Records where a compiled list's items array, its size and each item are found, so a list can be
 * read from raw IL2CPP memory. ArrayCheck looks up an array class's element class and element size
 * once, when it is built.
 */
namespace ModManager.Adapters;

using System;

// The parts of the compiled game a list's items are read through, whichever name the IL2CPP
// converter gave each one of them: the list's items array and class, where the list stores its
// items and its size, and how each item is read
internal sealed record ItemsShape(ArrayCheck Array, CellRead Item)
{
    public nint ListClass { get; init; }
    public int ItemsAt { get; init; }
    public int SizeAt { get; init; }
}

// The classes of one compiled, generic array's elements, and the size of one element
internal sealed class ArrayCheck
{
    private readonly nint _arrayClass;
    private nint _seen;

    public ArrayCheck(nint arrayClass)
    {
        _arrayClass = arrayClass;
        // An array class of zero leaves both the element class and the element size at zero.
        ElementClass = arrayClass == 0 ? 0 :
            Il2CppInterop.Runtime.IL2CPP.il2cpp_class_get_element_class(arrayClass);
        ElementSize = arrayClass == 0 ? 0 :
            Il2CppInterop.Runtime.IL2CPP.il2cpp_array_element_size(arrayClass);
    }

    public nint ElementClass { get; }
    public int ElementSize { get; }
}
