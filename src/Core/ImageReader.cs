/*
 * Declares a callback that returns length bytes found at rva.
 */
using System;

namespace ModManager.Core;

public delegate ReadOnlySpan<byte> ImageReader(uint rva, int length);
