/*
 * Defines the forms a dump cell can be read in, from flags and numbers to text, bytes, items and
 * pointers.
 */
using System;
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.InteropTypes;
using ModManager.Core;

namespace ModManager.Adapters;

// The form of every cell the dump holds an offset for, as the viewer reads it.
internal enum CellRead
{
    Flag, Int8, UInt8, Int16, UInt16, Int32, UInt32, Int64, Float, Double, Text, Bytes, Items, Pointer
}
