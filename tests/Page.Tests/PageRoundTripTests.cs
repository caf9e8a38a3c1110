/*
 * Builds a test page from modmanager.html, runs it once in headless Chromium and checks what the
 * page showed and sent. PageRun writes two pages beside the test dll. One holds only the first
 * phase's calls, for looking at by hand. The other puts Capture at the start of head and the
 * phases plus Harness at the end of body. Chromium loads the second with --dump-dom, and the
 * harness leaves a pre element holding URI-encoded JSON. The constructor parses that JSON into
 * Sent and Shots. PageRoundTripTests takes PageRun as a class fixture, so one Chromium run serves
 * every test in the class.
 */
using System.Diagnostics;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace Page.Tests;

/// <summary>
/// Loads the real page in headless Chromium, runs PageScript's calls for the hand-made views, clicks
/// every control that sends a command and reads back what the page showed and sent.
/// </summary>
public sealed class PageRun
{
    /// <summary>
    /// Every console.log message the page wrote, in order, including those caused by the harness's
    /// clicks; the first must parse as PageCommand.Ready.
    /// </summary>
    public IReadOnlyList<string> Sent { get; }
    /// <summary>
    /// All snapshots joined with newlines, so a theory's text may match in any phase's view.
    /// </summary>
    public string Shown => string.Join("\n", Shots);
    /// <summary>
    /// One snapshot per phase: the panel's textContent, a newline, then the src of each img in the
    /// panel, one per line; index 2 is the view from PageViews.Third.
    /// </summary>
    public IReadOnlyList<string> Shots { get; }

    public PageRun()
    {
        // modmanager.html must be copied to the test output folder; ReadAllText throws when it is
        // not there.
        var page = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "modmanager.html"));
        // Three arrays of script calls, one per phase; phases[0] opens the first view with every
        // part.
        var phases = PageViews.Phases();
        // Kept beside the test dll to look at by hand: the page with the first view, and the page with the clicking.
        var view = page.Replace("</body>", "<script>" + string.Join(";\n", phases[0]) +
            ";\ndocument.querySelector('details[data-guid]').open = true;</script>\n</body>");
        // The first phase's calls become one inline script before </body>, and the first details
        // element with a data-guid is opened, so that mod's details show without a click.
        File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "page-view.html"), view);
        // Capture goes right after <head> so that console.log is wrapped before any page script
        // runs. Each phase becomes a function literal in the phases array placed before Harness,
        // so the functions exist when Harness loops over them. String.Replace swaps every match,
        // so the page must have exactly one <head> and one </body>.
        var check = page.Replace("<head>", "<head>\n<script>" + Capture + "</script>")
            .Replace("</body>", "<script>\nvar phases = [" + string.Join(",", phases.Select(calls =>
                "function () {\n" + string.Join(";\n", calls) + ";\n}")) + "];\n" + Harness + "</script>\n</body>");
        // For each phase, Harness runs the calls, snapshots the panel, fills the profileName and
        // profileCode boxes, and fires focusin then focusout on the first text box. It then acts
        // on one control per data-cmd value before the rest, and calls escape. act skips disabled
        // controls, picks a select's last option, types "7" into number inputs and "x|y z%" into
        // other non-checkbox inputs, and clicks anything else.
        var file = Path.Combine(AppContext.BaseDirectory, "page-check.html");
        // After the phases, Harness closes the page and clicks the launcher. It then runs the boot
        // script's text again in global scope through indirect eval, with window.__modmanager
        // cleared, and afterwards puts the saved object back.
        File.WriteAllText(file, check);

        // The returned text is the dumped DOM followed by Chromium's stderr, so the failure
        // message below shows both.
        var dom = Chromium(file);
        // [^<]* stops at the first '<'. encodeURIComponent in the harness leaves no '<' or '&' in
        // the payload, so nothing comes back as an HTML entity.
        var match = Regex.Match(dom, "<pre id=\"page-check\">([^<]*)</pre>");
        Assert.True(match.Success, "the page wrote no result; Chromium gave:\n" + dom);
        // UnescapeDataString reverses encodeURIComponent; the JsonDocument is disposed when the
        // constructor ends, so both lists are copied out first.
        using var json = JsonDocument.Parse(Uri.UnescapeDataString(match.Groups[1].Value));
        Sent = json.RootElement.GetProperty("sent").EnumerateArray().Select(message => message.GetString()).ToList();
        Shots = json.RootElement.GetProperty("shots").EnumerateArray().Select(shot => shot.GetString()).ToList();
    }

    /// <summary>
    /// Starts Chromium headless on the file with a fresh profile and returns what it printed once
    /// the page's scripts had their time.
    /// </summary>
    private static string Chromium(string file)
    {
        // A new temporary user-data-dir per run keeps this Chromium apart from any other profile;
        // finally deletes it even when an assert throws.
        var profile = Directory.CreateTempSubdirectory("page-chromium-");
        try
        {
            // The browser path is fixed, so Chromium must be installed at /usr/bin/chromium.
            var start = new ProcessStartInfo("/usr/bin/chromium") { RedirectStandardOutput = true, RedirectStandardError = true };
            foreach (var argument in new[] { "--headless", "--no-sandbox", "--disable-gpu", "--disable-quic", "--no-first-run",
                         "--disable-background-networking", "--disable-component-update", "--disable-sync",
                         "--user-data-dir=" + profile.FullName, "--virtual-time-budget=5000", "--dump-dom", new Uri(file).AbsoluteUri })
                start.ArgumentList.Add(argument);
            using var chromium = Process.Start(start);
            // stderr is read asynchronously while stdout is read to its end; reading both one
            // after the other could stall once Chromium fills the unread stderr pipe.
            var errors = chromium.StandardError.ReadToEndAsync();
            var dom = chromium.StandardOutput.ReadToEnd();
            // Waits at most 120 000 ms; stdout has already reached its end here, so this mostly
            // waits for the process to exit.
            Assert.True(chromium.WaitForExit(120_000), "Chromium did not finish");
            // errors.Result blocks until stderr has been read to its end.
            return dom + errors.Result;
        }
        finally { profile.Delete(true); }
    }

    // Runs first in <head>: keeps every console.log line, which is how the page posts.
    private const string Capture = """
        var sent = [], shots = [];
        (function () { var log = console.log; console.log = function (m) { sent.push(String(m)); log.apply(console, arguments); }; })();
        """;

    // Runs last: each phase's calls, a snapshot of the panel's text and pictures, then every control.
    private const string Harness = """
        function act(node) {
          if (node.disabled) return;
          if (node.tagName === "SELECT") { node.selectedIndex = node.options.length - 1; node.dispatchEvent(new Event("change")); }
          else if (node.tagName === "INPUT" && node.type !== "checkbox") { node.value = node.type === "number" ? "7" : "x|y z%"; node.dispatchEvent(new Event("change")); }
          else node.click();
        }
        var panel = document.getElementById("panel");
        phases.forEach(function (calls) {
          calls();
          shots.push(panel.textContent + "\n" + Array.prototype.map.call(panel.querySelectorAll("img"), function (i) { return i.getAttribute("src"); }).join("\n"));
          var name = panel.querySelector("[data-keep=profileName]"), code = panel.querySelector("[data-keep=profileCode]");
          name.value = "My profile|1"; code.value = "{\"name\":\"Shared 100%\"}";
          var box = panel.querySelector("input[type=text]");
          box.dispatchEvent(new FocusEvent("focusin", { bubbles: true }));
          box.dispatchEvent(new FocusEvent("focusout", { bubbles: true }));
          var done = {};
          document.querySelectorAll("[data-cmd]").forEach(function (node) { done[node.getAttribute("data-cmd")] = true; act(node); });
          document.querySelectorAll("[data-cmd]").forEach(function (node) { if (!done[node.getAttribute("data-cmd")]) act(node); });
          window.__modmanager.escape();
        });
        window.__modmanager.close();
        document.getElementById("launcher").click();
        var api = window.__modmanager;
        window.__modmanager = undefined;
        (0, eval)(document.getElementById("boot").text);
        window.__modmanager = api;
        var out = document.createElement("pre");
        out.id = "page-check";
        out.textContent = encodeURIComponent(JSON.stringify({ sent: sent, shots: shots }));
        document.body.appendChild(out);
        """;
}

/// <summary>
/// xUnit builds the PageRun fixture once for this class and hands the same instance to every test,
/// so all of them read one Chromium run.
/// </summary>
public sealed class PageRoundTripTests(PageRun run) : IClassFixture<PageRun>
{
    [Fact]
    public void EveryControlSendsAMessagePageCommandReads()
    {
        // PageCommand.Parse turns each sent message back into a command; a message it cannot read
        // becomes Unknown, which fails the next assert.
        var commands = run.Sent.Select(PageCommand.Parse).ToList();
        Assert.Empty(commands.OfType<PageCommand.Unknown>());
        // commands[0] throws if nothing was sent at all.
        Assert.IsType<PageCommand.Ready>(commands[0]);
        // Names every public nested type of PageCommand except Unknown. The Except below leaves
        // the kinds no sent message had, so a new command type with no control sending it fails
        // this test.
        var kinds = typeof(PageCommand).GetNestedTypes().Where(type => type != typeof(PageCommand.Unknown)).Select(type => type.Name);
        Assert.Empty(kinds.Except(commands.Select(command => command.GetType().Name)));
        // Pieces with bars, spaces, percent signs and Chinese come back whole.
        Assert.Contains(new PageCommand.Set(PageViews.Greeting, "x|y z%"), commands);
        // "7" is what act types into number inputs, so the Max count box sends this Set.
        Assert.Contains(new PageCommand.Set(PageViews.MaxCount, "7"), commands);
        // Enabled's WorldState starts with false and Max Count's with true, and each asserted flag
        // is the opposite, so each world control asks to flip.
        Assert.Contains(new PageCommand.WorldScope(new SettingId(PageViews.Alpha, "General", "Enabled"), true), commands);
        Assert.Contains(new PageCommand.WorldScope(PageViews.MaxCount, false), commands);
        // Alpha's switch is Allowed(true, ...), so clicking it asks for false.
        Assert.Contains(new PageCommand.Switch(PageViews.Alpha, false), commands);
        // Alpha's links hold one ModLink for every LinkKind, GitHub among them.
        Assert.Contains(new PageCommand.OpenLink(PageViews.Alpha, LinkKind.GitHub), commands);
        // 4242 is the number given to the Old Maps browse entry and to its Missing profile step.
        Assert.Contains(new PageCommand.AskAuthor(4242), commands);
        // "trash-1" is both the only trash entry and Delta's Uninstalled switch.
        Assert.Contains(new PageCommand.Restore("trash-1"), commands);
        // These are the exact strings the harness typed into the profileName and profileCode boxes
        // before clicking.
        Assert.Contains(new PageCommand.ProfileSave("My profile|1"), commands);
        Assert.Contains(new PageCommand.ProfilePaste("{\"name\":\"Shared 100%\"}"), commands);
        // Evening is the one saved profile in the first view.
        Assert.Contains(new PageCommand.ProfileDelete("Evening"), commands);
        Assert.Contains(new PageCommand.AnswerRound(true), commands);
        // The focusin that the harness fires on the first text box gives Focus(true).
        Assert.Contains(new PageCommand.Focus(true), commands);
    }

    [Fact]
    public void SafeStartNoticeClosesAndRefusalWarningsAndNeedsShowByTheirRules()
    {
        // Shots[2] is the third phase: safe start running with FilesWaiting set as the refusal,
        // Alpha with one warning, and its need on.
        var shown = run.Shots[2];
        Assert.Contains("Close this: they are back on for the next start", shown);
        // The FilesWaiting refusal is set in this view, yet its line must not show while the
        // safe-start notice does.
        Assert.DoesNotContain("Files are still waiting", shown);
        // Alpha's single problem is a Warning with count 1, so it counts as one warning and no
        // error; its Needs relation is On, so no turn-on prompt appears.
        Assert.Contains("· 1 warning", shown);
        Assert.DoesNotContain("1 error", shown);
        Assert.DoesNotContain("Turn on what it needs", shown);
    }

    /// <summary>
    /// Each row starts with a group name used only in the failure message, followed by texts that
    /// must appear somewhere in Shown. The two data URIs in the mods row come from the first
    /// phase's Icons and Banners calls and show up through the img src lines of the snapshot.
    /// </summary>
    [Theory]
    [InlineData("mods", "Alpha Tools", "Beta Pack", "on at next start", "always on: this is the Mod Manager", "uninstalled, in the trash",
        "held while files change", "Tools for the camp.", "Turned on Beta Pack.", "Known broken: Crashes on load.", "Not marked as tested",
        "needs Beta Pack (>=1.0): off", "Gamma works with it", "Hooks the same methods as Beta Pack", "Bad wheel index",
        "Tab: Tool wheel (the game also uses it for Inventory)", "data:image/gif;base64,R0lGODlhAQABAAAAACw=", "data:image/gif;base64,R0lGODlhAQABAAAAACwB", "阿尔法工具")]
    [InlineData("updates", "Update v1.3.0", "Faster crafting.", "Update check failed: the server answered 500", "asks for more than before: uses the network", "Roll back to 1.1.0",
        "Rolled back to 1.1.0", "2.0: new pack", "Up to date (v1.2.0)", "Checking for an update", "No releases found", "On Nexus: Alpha Tools 1.3.0 (newer)",
        "Install failed: no zip in the release", "Showing the mods with an update")]
    [InlineData("settings", "Max count", "How many at most.", "Must be a whole number.", "Kept for this world (global: 10)", "Keep for this world",
        "Plain grey frames", "F5", "Wood, Stone", "Wood ×2, Stone ×1", "Bird cage: 1.5", "Makes: Stone", "Stone is rare.", "Shop category",
        "Trace calls", "takes effect after a restart")]
    [InlineData("problems", "Two copies of BepInEx were found.", "BepInEx 6.0.0-be.700 is installed", "plugins/Alpha/Alpha", "Missing texture")]
    [InlineData("plan", "Round 2: 3 suspects left", "The game crashed in this round.", "Could not move: Epsilon", "Held by the plan: Gamma",
        "Mods with errors then: Alpha Tools", "There is nothing to turn off.", "Safe start turns every mod off")]
    [InlineData("browse", "Fresh Fish", "More fish in rivers.", "340 downloads", "install by hand", "Map Lib", "Asking for the list of mods")]
    [InlineData("profiles", "Evening", "1 of 2 mods on, 1 settings", "Pasted profile Shared|One", "Alpha Tools: Max count 12 → 20", "missing Old Maps",
        "Saved Evening.", "这不是分享码。", "The share code of Evening is copied.")]
    [InlineData("trash and checks", "removed 2024-05-01 10:00 (this session), with settings", "12 tables, 3400 rows", "row 1203, Price: 12 → 15",
        "added row 9001", "50 MB compared", "Player.Update +16", "loaded before the Mod Manager could copy it", "code file changed on disk")]
    public void EveryViewShows(string group, params string[] texts)
    {
        // Contains is ordinal, so case, arrows, × signs and Chinese text must match exactly.
        Assert.All(texts, text => Assert.True(run.Shown.Contains(text), group + ": the page did not show \"" + text + "\""));
    }
}
