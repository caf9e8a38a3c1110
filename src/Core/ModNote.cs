/*
 * Positional sealed records with init-only properties; equality compares each property through its
 * own Equals.
 */
using System;

namespace ModManager.Core;

public sealed record SettingNote(SettingId Id, bool IsWarning, BilingualText Text);

public sealed record ModNote(string Guid, bool IsWarning, BilingualText Text);
