// One game folder per test, laid out and started the way HostExample does it (BepInEx's part on
// the stand-ins), with the page's side: messages in, scripts and views out.
using System.Text;
using System.Text.Json;
using HostExample;
using UnityEngine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public abstract class World : IDisposable
{
    protected readonly string Game = Path.Combine(Path.GetTempPath(), "mm-" + Guid.NewGuid().ToString("N")[..8]);

    protected World(Uri? web = null)
    {
        GameFolder.Lay(Game, web);
        Start();
    }

    /// <summary>A start of the game whose first frames have run and whose page said it is ready.</summary>
    protected static void StartIn(string game)
    {
        GameFolder.Start(game);
        GameFolder.Tick(2);
        GameFolder.Send("ready");
    }

    protected void Start() => StartIn(Game);
    protected string Plugins => Path.Combine(Game, "BepInEx", "plugins");
    protected string Off => Path.Combine(Game, "BepInEx", "ModManager", "off");
    protected string Cfg(string guid) => File.ReadAllText(Path.Combine(Game, "BepInEx", "config", guid + ".cfg"));
    protected static void Send(string command) => GameFolder.Send(command);
    protected static void Press(KeyCode key) => GameFolder.Tick(1, key);
    protected static void Open() => Press(KeyCode.F8);
    /// <summary>With the page open, frames until the checks the start and the opening set going (the fit, data
    /// and code checks) are in, so none of them redraws the page after a later step.</summary>
    protected static void Settle() => Until(() => View() is var view && view.GetProperty("dataCheck").GetProperty("state").GetString() != "checking"
        && view.GetProperty("codeCheck").GetProperty("state").GetString() != "checking"
        && view.GetProperty("mods").EnumerateArray().All(mod => mod.GetProperty("state").GetString() != "loaded" || mod.GetProperty("fit").ValueKind != JsonValueKind.Null));

    /// <summary>Frames until the condition holds (background work runs on threads); the test fails if it never does.</summary>
    protected static void Until(Func<bool> condition)
    {
        for (var end = DateTime.UtcNow.AddSeconds(30); !condition(); Thread.Sleep(10))
        {
            Assert.True(DateTime.UtcNow < end, "waited 30 seconds for a state that never came");
            GameFolder.Tick();
        }
    }

    protected static string Last => GameFolder.Page.Scripts.Last();
    protected static string Script(string call) => GameFolder.Page.Scripts.Last(script => script.Contains("." + call + "("));

    /// <summary>The first argument of the last script that called the page's function.</summary>
    protected static JsonElement Json(string call)
    {
        var script = Script(call);
        var reader = new Utf8JsonReader(Encoding.UTF8.GetBytes(script[(script.IndexOf("." + call + "(") + call.Length + 2)..]));
        return JsonElement.ParseValue(ref reader);
    }

    /// <summary>The view the page shows now.</summary>
    protected static JsonElement View() =>
        Json(GameFolder.Page.Scripts.Last(script => script.Contains(".open(") || script.Contains(".replace(")).Contains(".open(") ? "open" : "replace");

    protected static JsonElement Mod(string guid) =>
        View().GetProperty("mods").EnumerateArray().First(mod => mod.GetProperty("guid").GetString() == guid);

    public void Dispose()
    {
        GameFolder.Quit();
        // Taken off first, so a background thread of the ended game never writes to a closed log.
        var listeners = BepInEx.Logging.Logger.Listeners;
        lock (listeners) { foreach (var listener in listeners.ToList()) listener.Dispose(); listeners.Clear(); }
        try { Directory.Delete(Game, true); } catch (IOException) { }
    }
}
