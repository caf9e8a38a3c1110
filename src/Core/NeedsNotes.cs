/*
 * Builds one English and Chinese note from the outcome of switching on a needs section's mods. It
 * writes one sentence for each non-empty list, in the order turned on, failed, missing, wrong
 * version.
 */
namespace ModManager.Core;

using System.Collections.Generic;
using System.Linq;

/// <summary>
/// The note that tells a user what a needs section changed, in English and Chinese.
/// </summary>
public static class NeedsNotes
{
    /// <summary>Reports what has been turned on, and what still has to be fixed by hand.</summary>
    public static BilingualText TurnedOn(IReadOnlyList<string> turnedOn, IReadOnlyList<string> missing, IReadOnlyList<string> failed, IReadOnlyList<string> wrongVersion)
    {
        List<string> english = [];
        List<string> chinese = [];

        // English and Chinese sentences are always added together, so both lists keep the same
        // count and order.
        if (turnedOn.Count > 0)
        {
            english.Add("On from the next start: " + string.Join(", ", turnedOn) + ".");
            chinese.Add("下次启动时开启：" + string.Join("、", turnedOn) + "。");
        }

        if (failed.Count > 0)
        {
            english.Add("Could not turn on: " + string.Join(", ", failed) + ".");
            chinese.Add("无法开启：" + string.Join("、", failed) + "。");
        }

        if (missing.Count > 0)
        {
            english.Add("Not installed, so install these yourself: " + string.Join(", ", missing) + ".");
            chinese.Add("未安装，请自行安装：" + string.Join("、", missing) + "。");
        }

        if (wrongVersion.Count > 0)
        {
            english.Add("Wrong version, so install one that fits: " + string.Join(", ", wrongVersion) + ".");
            chinese.Add("版本不符，请安装符合要求的版本：" + string.Join("、", wrongVersion) + "。");
        }

        // English is empty only when all four input lists are empty.
        if (english.Count == 0)
        {
            return new BilingualText("Everything it needs is already on.", "它需要的模组都已开启。");
        }

        // English sentences are joined with spaces. Chinese ones need no separator because each
        // already ends with a full-width stop. Items inside a sentence are separated by ", " in
        // English and "、" in Chinese.
        return new BilingualText(string.Join(" ", english), string.Join("", chinese));
    }
}
