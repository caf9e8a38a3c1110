using System;
using System.Collections.Generic;
using System.IO;

namespace ModManager.Core;

/// <summary>One plugin's mod-manager metadata: its GUID, friendly name, file and hard dependencies.</summary>
public sealed record PluginNode(string Guid, string Name, string File, IReadOnlyList<string> HardDependencies);
