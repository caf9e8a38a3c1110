// The rules the jobs rest on: what a setting write keeps, what a start plan holds, when the open key
// counts, what a move refuses, what the log watch takes from the log file, and what a patch does.
using System.Reflection;
using BepInEx.Logging;
using HarmonyLib;
using HostExample;
using ModManager.Adapters;
using ModManager.Core;
using UnityEngine;
using Xunit;

/// <summary>
/// Narrow rules behind the page jobs. Most tests go through the page as JobTests does. The
/// log-watch test builds a LogWatch over a temporary LogOutput.log. The patch test applies real
/// Harmony patches to Target and reads them back with HarmonyPatches.Patched.
/// </summary>
public class RuleTests : World
{
    const string Fishing = "com.example.fishing", Campfire = "com.example.campfire";

    [Theory]
    [InlineData("8", "Size = 8", false)]
    [InlineData("50", "Size = 10", false)]
    [InlineData("big", "Size = 5", true)]
    public void ASettingKeepsOnlyAValueItTakes(string value, string saved, bool isWarned)
    {
        Open();
        Send($"set|{Fishing}|Catch|Size|{value}");
        Assert.Contains(saved, Cfg(Fishing));
        Assert.Equal(isWarned, Script("update").Contains("\"warn\":true"));
    }

    [Fact]
    public void AModTheStartPlanHoldsIsNotMoved()
    {
        Open();
        Settle();
        Send("safeStart");
        Send($"switch|{Fishing}|1");
        Send($"uninstall|{Fishing}|0");
        // During safe start, switching Fishing on and uninstalling it are both refused: the dll
        // stays in Off and the replace script carries a warning.
        Assert.True(File.Exists(Path.Combine(Off, "Fishing.dll")));
        Assert.Contains("\"warn\":true", Script("replace"));
    }

    [Fact]
    public void AMoveNeverOverwritesAFileAtItsTarget()
    {
        Directory.CreateDirectory(Off);
        // A file already at the target makes the switch-off stop: Campfire stays in Plugins and
        // the other file is untouched.
        File.WriteAllText(Path.Combine(Off, "Campfire.dll"), "another copy");
        Open();
        Send($"switch|{Campfire}|0");
        Assert.True(File.Exists(Path.Combine(Plugins, "Campfire.dll")));
        Assert.Equal("another copy", File.ReadAllText(Path.Combine(Off, "Campfire.dll")));
    }

    [Fact]
    public void TheOpenKeyIsIgnoredWhileTypingAndJustAfter()
    {
        Send("focus|1");
        Open();
        Assert.DoesNotContain(GameFolder.Page.Scripts, script => script.Contains(".open("));
        Send("focus|0");
        // After focus is lost, the key is still ignored until two ticks have passed.
        Open();
        Assert.DoesNotContain(GameFolder.Page.Scripts, script => script.Contains(".open("));
        GameFolder.Tick(2);
        Open();
        Assert.Contains(".open(", Last);
    }

    [Theory]
    [InlineData(KeyCode.Escape, KeyCode.None, "Cast = C")]
    [InlineData(KeyCode.V, KeyCode.LeftControl, "Cast = V")]
    public void ABindTakesTheNextKeyOrEndsOnEscape(KeyCode key, KeyCode held, string saved)
    {
        Open();
        Send($"bind|{Fishing}|Keys|Cast");
        UnityEngine.Frames.Hold(held);
        Press(key);
        UnityEngine.Frames.Release(held);
        Assert.Contains(saved, Cfg(Fishing));
    }

    [Theory]
    [InlineData("[Error  :    Early] boom\n[Warning:    Early] odd\n[Info   :Mod Manager] START\n[Error  :     Late] later\n", 3, 3)]
    [InlineData("[Error  :    Early] boom\n", 0, 1)]
    public void TheLogWatchTakesTheErrorsLoggedBeforeItsStartLineFirst(string log, int first, int last)
    {
        var folder = Directory.CreateTempSubdirectory().FullName;
        File.WriteAllText(Path.Combine(folder, "LogOutput.log"), log);
        var watch = new LogWatch(folder, "START", _ => { });
        watch.LogEvent(this, new LogEventArgs("now", LogLevel.Error, new ManualLogSource("Now")));
        watch.LogEvent(this, new LogEventArgs("chat", LogLevel.Info, new ManualLogSource("Now")));
        watch.Collect();
        Assert.Equal(first, watch.Book.All().Count);
        for (var tries = 0; tries < 20; tries++) watch.Collect();
        Assert.Equal(last, watch.Book.All().Count);
    }

    /// <summary>
    /// Target is the patched method. By Harmony's rules, a prefix returning bool can skip it, a ref
    /// __result can set its result, and a ref parameter named count can change its argument.
    /// </summary>
    public static void Target(int count) { }
    public static bool Skips() => false;
    public static void Result(ref int __result) { }
    public static void Args(ref int count) { }
    public static void Watches() { }

    [Theory]
    [InlineData(nameof(Skips), true, PatchEffect.CanSkip)]
    [InlineData(nameof(Result), true, PatchEffect.SetsResult)]
    [InlineData(nameof(Args), true, PatchEffect.ChangesArgs)]
    [InlineData(nameof(Watches), true, PatchEffect.RunsBefore)]
    [InlineData(nameof(Watches), false, PatchEffect.RunsAfter)]
    public void APatchIsReadForWhatItCanDo(string patch, bool isPrefix, PatchEffect effect)
    {
        var harmony = new Harmony("test.patches");
        var method = new HarmonyMethod(typeof(RuleTests).GetMethod(patch)!);
        // Whether the method goes in as a prefix or a postfix decides between RunsBefore and
        // RunsAfter for Watches.
        harmony.Patch(typeof(RuleTests).GetMethod(nameof(Target))!, prefix: isPrefix ? method : null, postfix: isPrefix ? null : method);
        var found = HarmonyPatches.Patched(new Dictionary<Assembly, string> { [typeof(RuleTests).Assembly] = "test" }, ["test"], _ => { });
        // Unpatching before the asserts leaves Target clean even if an assert fails; the read must
        // find exactly one use on RuleTests.Target.
        harmony.UnpatchAll("test.patches");
        Assert.Equal(effect, Assert.Single(found.Single(each => each.Method == "RuleTests.Target").Uses).Effect);
    }
}
