/*
 * Turns what patches declare into byte ranges, each tied to the function start it belongs to, so
 * that changed code can be matched against them.
 */
using System.Collections.Generic;
using ExiledToolkit;

namespace ModManager.Core;

/// <summary>
/// Something we know changes code, and which function.
///
/// A function's change normally starts with a hook. A custom signature claims
/// bytes somewhere inside one, which is why every span carries the range it
/// claims rather than assuming the hook.
/// </summary>
public sealed record CodeSpan(uint Function, uint Start, uint End, CodeSource Source)
{
    /// <summary>
    /// A hook at the start of a function, covering the bytes a hook overwrites.
    /// </summary>
    public static CodeSpan Hook(uint function, CodeSource source) =>
        new(function, function, function + ClaimClashes.HookBytes, source);

    /// <summary>
    /// A claim's change in each function it names: its hooks at the function's
    /// start, and its byte claims wherever they sit in the body.
    /// </summary>
    public static IReadOnlyList<CodeSpan> OfClaims(
        ClaimSet claims,
        System.Func<string, IReadOnlyList<uint>> startsOf)
    {
        // There is one span per start the lookup returns, so a method that resolves to several
        // starts gets several spans, and one that resolves to none gets none.
        var spans = new List<CodeSpan>();
        foreach (var hook in claims.Hooks)
            foreach (var start in startsOf(hook.Method))
                spans.Add(Hook(start, CodeSource.Claim));
        // Byte claims with a negative offset or no length are dropped. The rest become a half-open
        // range inside the function: offset 8 and length 4 at start 0x1000 give 0x1008 up to
        // 0x100C.
        foreach (var bytes in claims.Bytes)
            if (bytes.Offset >= 0 && bytes.Length > 0)
                foreach (var start in startsOf(bytes.Method))
                    spans.Add(new(
                        start,
                        start + (uint)bytes.Offset,
                        start + (uint)bytes.Offset + (uint)bytes.Length,
                        CodeSource.Claim));
        return spans;
    }
}
