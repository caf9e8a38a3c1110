using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>
/// What reading a DLL's metadata found.
/// </summary>
/// <param name="Types">Every type name the DLL's metadata refers to.</param>
/// <param name="Members">Every referenced member, as its parent type plus name.</param>
/// <param name="NativeImports">Every name a <c>[DllImport]</c> resolves to.</param>
/// <param name="CarriesProgram">True when the DLL carries another plugin assembly inside it.</param>
public sealed record DllFacts(
    IReadOnlyCollection<string> Types,
    IReadOnlyCollection<string> Members,
    IReadOnlyCollection<string> NativeImports,
    bool CarriesProgram);
