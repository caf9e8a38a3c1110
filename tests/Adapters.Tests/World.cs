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

    protected World()
    {
        GameFolder.Lay(Game);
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
    /// <summary>Frames until the condition holds (background work runs on threads), five seconds at most.</summary>
    protected static void Until(Func<bool> condition)
    {
        for (var end = DateTime.UtcNow.AddSeconds(5); !condition() && DateTime.UtcNow < end; Thread.Sleep(10)) GameFolder.Tick();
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
        foreach (var listener in BepInEx.Logging.Logger.Listeners.ToList()) listener.Dispose();
        try { Directory.Delete(Game, true); } catch (IOException) { }
    }
}
