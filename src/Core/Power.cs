namespace ModManager.Core;

/// <summary>Something a DLL is capable of.</summary>
public enum Power
{
    /// <summary>The file wasn't readable as an Il2Cpp DLL — nothing to enumerate.</summary>
    Unreadable,

    /// <summary>Talks to the network.</summary>
    Network,

    /// <summary>Starts a program.</summary>
    StartsPrograms,

    /// <summary>Goes below the managed runtime: P/Invokes native code or marshals it to a delegate.</summary>
    NativeCode,

    /// <summary>Pulls in code of its own at runtime: loads another assembly, or one travelling alongside it.</summary>
    LoadsOtherCode,

    /// <summary>Reads or writes the registry.</summary>
    Registry,

    /// <summary>Opens a URL.</summary>
    OpensFiles,

    /// <summary>Brings a DLL the mod did not have before.</summary>
    AddsDll,
}
