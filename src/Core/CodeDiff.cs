/*
 * Finds every byte that differs between an expected and an actual buffer and records the
 * differences as CodeRun spans addressed from the given rva. Runs are appended to a list the
 * caller supplies, so several calls can build up one list.
 */
using System.Buffers.Binary;

namespace ModManager.Core;

/// <summary>
/// Compares executable bytes against a pristine copy of the same build, byte for byte, and
/// collects every region that differs as runs of consecutive addresses.
/// </summary>
public static class CodeDiff
{
    private const int BlockSize = 4096;

    /// <summary>The differing bytes between expected and actual, as runs.</summary>
    public static int Add(
        ReadOnlySpan<byte> expected,
        ReadOnlySpan<byte> actual,
        uint rva,
        List<CodeRun> runs)
    {
        // Only the shorter of the two lengths is compared, so bytes past it in either buffer are
        // never counted.
        int length = Math.Min(expected.Length, actual.Length);
        int differing = 0;

        // Compared 4 KB at a time: most blocks agree, and an agreeing block never needs its
        // bytes looked at individually.
        for (int block = 0; block < length; block += BlockSize)
        {
            int count = Math.Min(BlockSize, length - block);
            if (expected.Slice(block, count).SequenceEqual(actual.Slice(block, count)))
            {
                continue;
            }

            for (int offset = block; offset < block + count; offset++)
            {
                if (expected[offset] == actual[offset])
                {
                    continue;
                }

                differing++;
                uint position = rva + (uint)offset;
                // A differing byte right after the last run extends that run. Differences at
                // 0x1000 and 0x1001 become one run (0x1000, 2), and this also joins onto a run
                // left by an earlier call.
                if (runs.Count > 0 && runs[^1].End == position)
                {
                    runs[^1] = new CodeRun(runs[^1].Rva, runs[^1].Length + 1);
                }
                else
                {
                    runs.Add(new CodeRun(position, 1));
                }
            }
        }

        // This equals the total run length this call added.
        return differing;
    }
}
