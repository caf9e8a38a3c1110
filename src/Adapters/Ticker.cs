/*
 * A Unity component whose Update hands the frame's real time and frame number to the static
 * ModsSession, if one is set. Its quit hook tells that session the game is closing. Exceptions
 * from either are caught and logged and never reach Unity.
 */
namespace ModManager.Adapters;

using System;
using System.Collections.Generic;
using UnityEngine;

// Runs the Mods screen's per-frame work on the game's main thread
public sealed class Ticker : MonoBehaviour
{
    private const int MaxReportedFailures = 20;

    internal static ModsSession? Session;
    internal static Action<string> Log = _ => { };
    private static readonly HashSet<string> ReportedFailures = new();

    /// <summary>
    /// Il2CppInterop builds the managed wrapper of an injected component through this pointer
    /// constructor.
    /// </summary>
    public Ticker(nint pointer) : base(pointer) { }

    private void Update()
    {
        // Read once into a local so that clearing the field mid-frame cannot turn the call into a
        // null dereference.
        var session = Session;
        if (session == null) return;
        try
        {
            session.Update(Time.realtimeSinceStartup, Time.frameCount);
        }
        catch (Exception ex)
        {
            ReportOnce(ex);
        }
    }

    // Lets the session note that the game is closing normally
    private void OnApplicationQuit()
    {
        try
        {
            Session?.Quitting();
        }
        catch (Exception ex)
        {
            Log($"could not note that the game closed normally: {ex}");
        }
    }

    // Something going wrong every frame would otherwise fill the log with the same line 60 times
    // a second
    private static void ReportOnce(Exception ex)
    {
        var tag = ex.GetType().Name + ": " + ex.Message;
        // A tag is the exception's type name plus its message, so one type with different messages
        // counts more than once; after 20 distinct tags nothing more is logged.
        if (ReportedFailures.Count >= MaxReportedFailures || !ReportedFailures.Add(tag)) return;
        Log("Mods screen update failed (each kind of failure is logged once): " + ex);
    }
}
