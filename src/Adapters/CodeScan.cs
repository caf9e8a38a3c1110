/*
 * Checks whether the game's loaded native code differs from GameAssembly.dll on disk, and names
 * the functions that changed. Start takes a snapshot of how many methods Harmony has patched and
 * how many claims the mods make, then runs Compare on a background thread. Compare publishes its
 * result in _finished and clears _isScanning. Each frame, Continue takes that result once, sorts
 * the changes against Harmony's patches, and walks the il2cpp classes in slices of about 2 ms to
 * name the changed functions. Finish stores the names and the misses across checks, so later
 * checks skip work already done.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using ExiledToolkit;
using ExiledToolkit.Kit;
using HarmonyLib;
using Il2CppInterop.Common;
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.Runtime;
using Il2CppInterop.Runtime.Runtime.VersionSpecific.Class;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
///   Compares the game's code as it is loaded in memory with <c>GameAssembly.dll</c> on disk, on a thread of
///   its own, and sorts what differs into what Harmony and the mods' claims explain and what nothing does.
///   The functions that changed are then named from the classes the game's images list, in slices spread
///   over frames so the naming doesn't stall the game.
/// </summary>
internal sealed partial class CodeScan
{
    /// <summary>
    /// The length of one naming slice in Stopwatch ticks, which is 2 ms: with a Frequency of
    /// 10,000,000 it is 20,000 ticks.
    /// </summary>
    private static readonly long SliceTicks = Stopwatch.Frequency * 2 / 1_000;
    private const string Module = "GameAssembly.dll";
    private const int ChunkBytes = 1 << 20;
    /// <summary>
    /// Spare room in the buffer beyond ChunkBytes. Where Relocations.SafeEnd gives an end past
    /// start + ChunkBytes, the chunk is longer than 1 MiB, and these 16 bytes hold the extra; a
    /// longer chunk would make AsSpan throw.
    /// </summary>
    private const int ChunkSlack = 16;
    /// <summary>
    /// 64 &lt;&lt; 10 is 65,536 changed bytes, reported as 64 KB when the scan gives up.
    /// </summary>
    private const int MostChangedBytes = 64 << 10;
    private const int MostRuns = 5_000;
    /// <summary>
    /// These three are tested against the State and Protect values that VirtualQuery fills in, in
    /// IsReadable.
    /// </summary>
    private const uint Committed = 0x1000;
    private const uint ReadableProtections = 0x02 | 0x04 | 0x08 | 0x20 | 0x40 | 0x80;
    private const uint GuardPage = 0x100;

    private readonly Action<string> _log;
    private readonly Func<bool> _isSliceSpent;
    /// <summary>
    /// Names found by earlier checks, kept by code position, so a later Sort doesn't look for them
    /// again.
    /// </summary>
    private readonly Dictionary<uint, string> _names = new();
    /// <summary>
    /// Changed functions that a complete walk of every class could not name.
    /// </summary>
    private readonly HashSet<uint> _nameless = [];
    /// <summary>
    /// Where each claimed method was found to start, by its full name. An empty list means it was
    /// looked for and found nowhere.
    /// </summary>
    private readonly Dictionary<string, IReadOnlyList<uint>> _startsByName = new(StringComparer.Ordinal);
    /// <summary>How many methods Harmony had patched, and how many hook and byte claims there were, when the last check started.</summary>
    private (int Patched, int Hooks, int Bytes)? _lastMark;
    private Naming? _naming;
    /// <summary>The result of the scan, handed over by the scan thread when it has one.</summary>
    private ScanResult? _finished;
    /// <summary>When the frame that names things stops its slice and waits for the next one.</summary>
    private long _sliceEndsAt;
    /// <summary><c>0</c>, or <c>1</c> while the scan is running.</summary>
    private int _isScanning;

    public CodeScan(Action<string> log)
    {
        _log = log;
        // The lambda reads _sliceEndsAt on each call, so Advance must set the deadline before it
        // passes this to the job.
        _isSliceSpent = () => Stopwatch.GetTimestamp() >= _sliceEndsAt;
    }

    /// <summary>
    ///   Starts comparing the game's code with its file on a thread of its own. Does nothing while a check
    ///   is already running or being named.
    /// </summary>
    public bool Start(ClaimSet claims, bool isAsked)
    {
        // A running scan or naming counts as started, so true is returned without starting
        // anything.
        if (_naming != null || Volatile.Read(ref _isScanning) != 0)
            return true;

        (int patched, int hooks, int bytes) = (Harmony.GetAllPatchedMethods().Count(), claims.Hooks.Count, claims.Bytes.Count);
        // Nothing was patched or claimed anew since the last check, so unless asked it isn't run again:
        // <c>false</c> means the scan was not started rather than that it found nothing.
        if (!isAsked && _lastMark == (patched, hooks, bytes))
            return false;
        // The earlier read is only a cheap check; this exchange makes sure just one of two racing
        // calls starts a thread.
        if (Interlocked.CompareExchange(ref _isScanning, 1, 0) != 0)
            return true;

        var thread = new Thread(Scan)
        {
            IsBackground = true,
            Name = "Mod Manager code check",
            Priority = ThreadPriority.BelowNormal
        };

        // The mark is taken before the thread starts, so a second Start with the same counts
        // returns false even while this scan is still running.
        _lastMark = (patched, hooks, bytes);
        thread.Start();
        return true;
    }

    /// <summary>Gives the frame that names things another slice. Nothing while the check or its naming is still going on.</summary>
    public CodeCheck? Continue(Func<ClaimSet> claims)
    {
        if (_naming is { } naming)
            return Advance(naming);

        // Exchange takes the result exactly once, so a result is sorted and logged only on the
        // first Continue that sees it.
        if (Interlocked.Exchange(ref _finished, null) is { } finished)
        {
            if (finished is ScanResult.Failed failed)
            {
                _log(failed.Note);
                return new CodeCheck.NoScan(failed.Reason);
            }

            if (finished is ScanResult.Found found)
            {
                _log(found.Note);
                return Sort(found, claims());
            }
        }

        // Null means the scan hasn't finished yet, or no scan was started.
        return null;
    }

    /// <summary>
    ///   Sorts what changed into what Harmony explains and what it doesn't, and starts naming the functions
    ///   of the latter that no earlier check named or gave up on.
    /// </summary>
    private CodeCheck Sort(ScanResult.Found found, ClaimSet claims)
    {
        try
        {
            List<CodeSpan> harmony = HarmonySpans(found);
            // Only Harmony's spans are passed here, so the unreported functions include those the
            // mods claim as well as those nothing explains; the claims are applied later, in
            // Finish.
            IEnumerable<uint> functions = CodeReading.Explain(found.Scanned, found.Runs, harmony, rva => FunctionOf(found, rva))
                                                     .Unreported.Select(code => code.Function);
            // ToHashSet in Naming runs this filter once, at construction, against the names and
            // misses from earlier checks.
            var naming = new Naming(found, claims, harmony, ClaimTypesToFind(claims), functions.Where(rva => !_names.ContainsKey(rva) && !_nameless.Contains(rva)));

            // With nothing left to look for, Finish runs at once and Job stays null, so KeepMisses
            // is skipped.
            if (naming.IsComplete)
                return Finish(naming);

            naming.Job = new SlicedJob(Walk(naming));
            _naming = naming;
            // The first slice runs in the same frame the result arrives.
            return Advance(naming);
        }
        catch (Exception ex)
        {
            _log($"could not sort what the check of the game's code found: {ex}");
            return new CodeCheck.NoScan(NoScanReason.Unreadable);
        }
    }

    /// <returns>Nothing once there are no slices of naming left to run this frame.</returns>
    private CodeCheck? Advance(Naming naming)
    {
        try
        {
            _sliceEndsAt = Stopwatch.GetTimestamp() + SliceTicks;

            // A false from the job means there is more to do, so _naming is kept and the next
            // Continue resumes the walk.
            if (naming.Job is { } job && !job.Advance(_isSliceSpent))
                return null;
        }
        catch (Exception ex)
        {
            // The slice that fails is done either way: what was named before it keeps its name.
            naming.IsCutShort = true;
            _log($"could not name every changed game method: {ex.Message}");
        }

        // Reached when the walk ends or fails, so that the next Continue can take a new result.
        _naming = null;
        return Finish(naming);
    }

    private CodeCheck Finish(Naming naming)
    {
        foreach ((uint rva, string name) in naming.Names)
            _names[rva] = name;

        // Misses are kept only after a walk that reached its end. A walk that failed partway might
        // have found what it missed, had it gone on.
        if (naming.Job is { } && !naming.IsCutShort)
            KeepMisses(naming);

        ScanResult.Found found = naming.Found;
        // Claimed methods are resolved from this naming's Starts first, then from what earlier
        // checks stored.
        var spans = naming.Harmony.Concat(CodeSpan.OfClaims(naming.Claims, method => naming.Starts.TryGetValue(method, out List<uint>? starts) ? starts : StartsOf(method))).ToList();
        // Names come from _names, which Finish has just updated, so functions named by earlier
        // checks keep their names.
        var reading = CodeReading.Explain(found.Scanned, found.Runs, spans, rva => FunctionOf(found, rva)).Named(rva => _names.TryGetValue(rva, out string? name) ? name : null);

        return new CodeCheck.Done(reading, Array.Empty<string>());
    }

    /// <summary>
    ///   Keeps, after a naming that ran to its end, where each claimed method was found to start, or that it
    ///   was found nowhere, so later checks don't look for it again.
    /// </summary>
    private void KeepMisses(Naming naming)
    {
        foreach ((string type, HashSet<string> names) in naming.ClaimTypes)
        foreach (string name in names)
        {
            string full = $"{type}.{name}";
            // A method found nowhere gets an empty list, so ClaimTypesToFind skips it from then
            // on.
            _startsByName[full] = naming.Starts.TryGetValue(full, out List<uint>? found) ? found : Array.Empty<uint>();
        }

        // Functions no method of any class starts at stay nameless, so no later check looks for them again.
        foreach (uint rva in naming.Functions)
            _nameless.Add(rva);
    }

    private IReadOnlyList<uint> StartsOf(string method) => _startsByName.TryGetValue(method, out IReadOnlyList<uint>? starts) ? starts : Array.Empty<uint>();

    /// <summary>The methods the mods claim code in that no earlier check looked for, as method names by type name.</summary>
    private Dictionary<string, HashSet<string>> ClaimTypesToFind(ClaimSet claims)
    {
        var types = new Dictionary<string, HashSet<string>>(StringComparer.Ordinal);

        // Hook and byte claims on the same method collapse into one entry, because the names go
        // into a set.
        foreach (string name in claims.Hooks.Select(hook => hook.Method).Concat(claims.Bytes.Select(bytes => bytes.Method)).Where(name => !_startsByName.ContainsKey(name)))
        {
            // The type name is split off at the last dot, so "A.B.C" gives type "A.B" and method
            // "C". Names with no dot, or with a dot at either end, are skipped.
            int dot = name.LastIndexOf('.');

            if (dot <= 0 || dot == name.Length - 1)
                continue;

            string type = name[..dot];

            if (!types.TryGetValue(type, out HashSet<string>? names))
                types[type] = names = new HashSet<string>(StringComparer.Ordinal);

            names.Add(name[(dot + 1)..]);
        }

        return types;
    }

    private static List<CodeSpan> HarmonySpans(ScanResult.Found found)
    {
        var spans = new List<CodeSpan>();

        foreach (MethodBase method in Harmony.GetAllPatchedMethods())
        {
            // Patched methods whose native start can't be read, or that start outside the compared
            // code, add no span.
            if (CodeStartOf(method) is not { } at)
                continue;

            if (found.RvaOf(at) is not { } rva)
                continue;

            spans.Add(CodeSpan.Hook(rva, CodeSource.Harmony));
        }

        return spans;
    }

    /// <returns>Where the method's code starts, read off its il2cpp method info, or <c>null</c> where there is none.</returns>
    private static unsafe nint? CodeStartOf(MethodBase method)
    {
        try
        {
            FieldInfo? field = Il2CppInteropUtils.GetIl2CppMethodInfoPointerFieldForGeneratedMethod(method);
            // A field that is missing, or that doesn't hold an nint, counts as no method info.
            nint info = field?.GetValue(null) is nint value ? value : nint.Zero;

            if (info == nint.Zero)
                return null;

            return UnityVersionHandler.Wrap((Il2CppMethodInfo*)info).MethodPointer;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// The reader serves bytes from the loaded image only when at + length stays within
    /// SizeOfImage. With SizeOfImage 0x1000, at 0xFF0 and length 0x20, the end is 0x1010, so it
    /// returns an empty span. The ulong cast keeps that sum from wrapping.
    /// </summary>
    private static unsafe uint? FunctionOf(ScanResult.Found found, uint rva) => FunctionStarts.Of(new ImageReader((at, length) => at <= found.Image.SizeOfImage
                                                                                                                              && (ulong)at + (uint)length <= found.Image.SizeOfImage
                                                                                                                              ? new ReadOnlySpan<byte>((found.Base + (nint)at).ToPointer(), length)
                                                                                                                              : ReadOnlySpan<byte>.Empty),
                                                                                            found.Image.Functions, rva);

    /// <returns>Where an image comes in the order the images are walked: lower first.</returns>
    private static int RankOf(string image) => image switch
    {
        "HotUpdate.dll" => 0,
        "Assembly-CSharp.dll" => 1,
        _ => 2
    };

    /// <summary>Visits every class of every image, one class a step, until there is nothing left to name.</summary>
    private static IEnumerable<bool> Walk(Naming naming)
    {
        foreach (nint image in Images())
        {
            uint count = IL2CPP.il2cpp_image_get_class_count(image);

            for (uint i = 0; i < count; i++)
            {
                // Checked before each class, so the walk stops as soon as the last claim and
                // function are found rather than visiting every image.
                if (naming.IsComplete)
                    yield break;

                Visit(IL2CPP.il2cpp_image_get_class(image, i), naming);
                // One step covers a whole class, so a class with many methods can run past the
                // slice's deadline.
                yield return true;
            }
        }
    }

    /// <summary>
    ///   Looks for the claimed methods in a class whose name the mods claim methods on, and names every
    ///   changed function that one of the class's methods starts at.
    /// </summary>
    private static unsafe void Visit(nint klass, Naming naming)
    {
        if (klass == nint.Zero)
            return;

        // The name is fetched only while claimed types remain to be found.
        if (naming.ClaimTypes.Count > 0 && IL2CPP.il2cpp_class_get_name_(klass) is { } className && naming.ClaimTypes.TryGetValue(className, out HashSet<string>? names))
            FindClaimed(klass, className, names, naming);

        if (naming.Functions.Count == 0)
            return;

        INativeClassStruct wrapped = UnityVersionHandler.Wrap((Il2CppClass*)klass);
        Il2CppMethodInfo** methods = wrapped.Methods;

        if (methods == null)
            return;

        for (int j = 0; j < wrapped.MethodCount; j++)
        {
            Il2CppMethodInfo* method = methods[j];

            if (method == null)
                continue;

            // Method pointers outside the compared code section, including null ones, give no RVA
            // and are skipped.
            if (naming.Found.RvaOf(UnityVersionHandler.Wrap(method).MethodPointer) is not { } at)
                continue;

            // Remove succeeds only the first time, so where several methods start at one function,
            // the first method the walk meets gives the name.
            if (naming.Functions.Remove(at))
                naming.Names[at] = $"{IL2CPP.il2cpp_class_get_name_(klass) ?? "?"}.{IL2CPP.il2cpp_method_get_name_((nint)method) ?? "?"}";
        }
    }

    private unsafe void Scan()
    {
        ScanResult result;

        try
        {
            result = Compare();
        }
        catch (Exception ex)
        {
            // The default reason goes with an exception. Every other failure sets its own reason
            // in Compare.
            result = new ScanResult.Failed(default, $"could not compare the game's code with GameAssembly.dll: {ex}");
        }

        // The result is published before the flag is cleared, so a Start that sees the flag at 0
        // can't begin a new scan before this result is visible.
        Volatile.Write(ref _finished, result);
        Volatile.Write(ref _isScanning, 0);
    }

    /// <summary>
    ///   Reads the game's code off GameAssembly.dll, applies the file's relocations for where the game loaded
    ///   it, and collects where it differs from the code in memory. Gives up where the file is from another
    ///   build or far more differs than mods change.
    /// </summary>
    private static unsafe ScanResult Compare()
    {
        var clock = Stopwatch.StartNew();
        // The handle is the base address the module loaded at, and its headers are read straight
        // from that address.
        nint module = GetModuleHandleW(Module);

        if (module == nint.Zero)
            return new ScanResult.Failed(NoScanReason.Unreadable, "found no GameAssembly.dll loaded, so the game's code is not checked");

        if (PathOf(module) is not { } path || !File.Exists(path))
            return new ScanResult.Failed(NoScanReason.Unreadable, "could not find GameAssembly.dll on disk, so the game's code is not checked");

        // Sharing read, write and delete lets the open succeed while other handles hold the file.
        using var file = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Write | FileShare.Delete);
        CodeImage mapped = CodeImage.Read(new ReadOnlySpan<byte>(module.ToPointer(), CodeImage.HeaderBytes));
        CodeImage on_disk = CodeImage.Read(ReadAt(file, 0, CodeImage.HeaderBytes));

        if (mapped == null || on_disk == null)
            return new ScanResult.Failed(NoScanReason.Unreadable, "could not read the headers of GameAssembly.dll, so the game's code is not checked");

        // A different link time stamp means the file on disk isn't the build in memory, so any
        // comparison would be meaningless.
        if (mapped.TimeStamp != on_disk.TimeStamp)
            return new ScanResult.Failed(NoScanReason.FileChanged, "GameAssembly.dll on disk is from another build than the one the game loaded, so the game's code is not checked");

        if (on_disk.ManagedCode is not { } code)
            return new ScanResult.Failed(NoScanReason.Unreadable, "found no il2cpp part in GameAssembly.dll, so the game's code is not checked");

        if (RelocationsIn(file, on_disk, code) is not { } relocations)
            return new ScanResult.Failed(NoScanReason.Unreadable, "could not read the relocations of GameAssembly.dll, so the game's code is not checked");

        // How far the loader moved the image from its preferred base. For example, an ImageBase of
        // 0x180000000 loaded at 0x7FF800000000 gives 0x7FF680000000, which the relocations add
        // back into the file's bytes.
        long delta = module.ToInt64() - (long)on_disk.ImageBase;
        uint end = code.Rva + code.Compared;
        var buffer = new byte[ChunkBytes + ChunkSlack];
        var runs = new List<CodeRun>();
        int ranges = 0;
        long scanned = 0;
        uint next;

        for (uint start = code.Rva; start < end; start = next)
        {
            next = Math.Min(end, Relocations.SafeEnd(Math.Min(end, start + ChunkBytes), relocations));

            var chunk = buffer.AsSpan(0, (int)(next - start));
            // The chunk's file offset is its distance from the code section's start, added to the
            // section's offset in the file.
            ReadInto(file, code.FileOffset + (start - code.Rva), chunk);
            Relocations.Apply(chunk, start, relocations, delta);

            foreach ((uint at, int length) in ReadablePieces(module, start, next))
            {
                // Only committed, readable pages are compared. The sum of what CodeDiff.Add
                // returns is counted as changed bytes, both in the limit and in the note.
                ranges += CodeDiff.Add(chunk.Slice((int)(at - start), length), new ReadOnlySpan<byte>((module + (nint)at).ToPointer(), length), at, runs);
                scanned += length;
            }

            // The limits are checked once per chunk, so one chunk's worth of changes can push past
            // them before the scan stops.
            if (ranges > MostChangedBytes || runs.Count > MostRuns)
                return new ScanResult.Failed(NoScanReason.TooMany, $"found over {MostChangedBytes >> 10} KB of the game's code changed, far more than mods change, so GameAssembly.dll on disk can't be the one the game loaded");
        }

        // scanned >> 20 rounds down to whole MB, so 40,000,000 bytes is reported as 38.
        string note = $"compared {scanned >> 20} MB of the game's code with GameAssembly.dll in {clock.ElapsedMilliseconds} ms: {ranges} bytes differ in {runs.Count} places";

        return new ScanResult.Found(module, on_disk, code, scanned, runs, note);
    }

    /// <returns>The file's relocations, or <c>null</c> where it doesn't have them.</returns>
    private static unsafe IReadOnlyList<Relocation>? RelocationsIn(FileStream file, CodeImage image, ImageSection code)
    {
        if (image.Relocations.Size == 0)
            return Array.Empty<Relocation>();

        if (image.FileOffsetOf(image.Relocations) is not { } at)
            return null;

        return Relocations.In(ReadAt(file, at, (int)image.Relocations.Size), code.Rva, code.Rva + code.Compared);
    }

    /// <summary>
    ///   The parts of the address range that are committed and readable, since reading anything else off the
    ///   copy in memory would fault.
    /// </summary>
    private static unsafe IEnumerable<(uint At, int Length)> ReadablePieces(nint module, uint rva, uint end)
    {
        var pieces = new List<(uint, int)>();
        uint at = rva;

        while (at < end)
        {
            // A failed query stops the walk, and the rest of the range isn't compared.
            if (VirtualQuery(module + (nint)at, out MemoryInfo info, (nuint)Marshal.SizeOf<MemoryInfo>()) == nuint.Zero)
                break;

            var base_at = (long)info.BaseAddress;
            // Moves to the end of the queried region, relative to the module, and always at least
            // one byte forward. For example, at 0x1000 in a region from module + 0x1000 of size
            // 0x3000 gives 0x4000, capped at end.
            uint next = (uint)Math.Min(end, Math.Max((ulong)(at + 1), (ulong)(base_at + info.RegionSize) - (ulong)module));

            if (IsReadable(info))
                pieces.Add((at, (int)(next - at)));

            at = next;
        }

        return pieces;
    }

    /// <summary>
    /// Guard pages are left out, since reading one raises an exception.
    /// </summary>
    private static bool IsReadable(MemoryInfo info) => info.State == Committed
                                                       && (info.Protect & ReadableProtections) != 0
                                                       && (info.Protect & GuardPage) == 0;

    /// <returns>What <c>At</c> in the file holds.</returns>
    /// <exception cref="EndOfStreamException">The file has less to give there.</exception>
    private static byte[] ReadAt(FileStream file, long at, int length)
    {
        var bytes = new byte[length];
        ReadInto(file, at, bytes);
        return bytes;
    }

    private static void ReadInto(FileStream file, long at, Span<byte> bytes)
    {
        file.Position = at;
        int filled = 0;

        while (filled < bytes.Length)
        {
            // Read may return fewer bytes than asked, so the loop keeps reading until the span is
            // full. The exception reaches Scan's catch and becomes a failed scan.
            int read = file.Read(bytes[filled..]);
            if (read <= 0)
                throw new EndOfStreamException("GameAssembly.dll ended early");
            filled += read;
        }
    }

    private static unsafe string? PathOf(nint module)
    {
        var path = new System.Text.StringBuilder(1024);
        uint length = GetModuleFileNameW(module, path, (uint)path.Capacity);
        // A length that fills the whole buffer is taken as a cut-off path.
        return length == 0 || length >= (ulong)path.Capacity ? null : path.ToString();
    }

    [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
    private static extern nint GetModuleHandleW(string name);

    [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
    private static extern uint GetModuleFileNameW(nint module, System.Text.StringBuilder path, uint size);

    [DllImport("kernel32.dll")]
    private static extern nuint VirtualQuery(nint address, out MemoryInfo info, nuint length);

    /// <summary>
    /// The field order and sizes must match what VirtualQuery writes, because the call passes
    /// Marshal.SizeOf of this struct as the length.
    /// </summary>
    private struct MemoryInfo
    {
        public nint BaseAddress;
        public nint AllocationBase;
        public uint AllocationProtect;
        public ushort PartitionId;
        public nint RegionSize;
        public uint State;
        public uint Protect;
        public uint Type;
    }

    /// <summary>What the scan thread makes of the code it looked at.</summary>
    private abstract record ScanResult(string Note)
    {
        /// <summary>Nothing is known about the game's code this time.</summary>
        public sealed record Failed(NoScanReason Reason, string Note) : ScanResult(Note);

        /// <summary>
        ///   Where the game's code in memory differs from its file (<see cref="Core.CodeDiff"/>), with the
        ///   file's image and the code section the comparison went by.
        /// </summary>
        public sealed record Found(nint Base, CodeImage Image, ImageSection Code, long Scanned, IReadOnlyList<CodeRun> Runs, string Note) : ScanResult(Note)
        {
            /// <summary>The position in <c>GameAssembly.dll</c> of the address a pointer in memory is at, or <c>null</c> where it isn't into the game's code that it's pointing.</summary>
            public uint? RvaOf(nint address)
            {
                long rva = (long)address - (long)Base;
                // With Code.Rva 0x1000 and Compared 0x500000, Base + 0x2000 gives 0x2000. Base +
                // 0x800, or any address below Base, gives null.
                return rva < Code.Rva || rva >= Code.Rva + Code.Compared ? null : (uint)rva;
            }
        }
    }

    /// <summary>What the sliced part of the check has named and what it still looks for.</summary>
    private sealed class Naming
    {
        public Naming(ScanResult.Found found, ClaimSet claims, List<CodeSpan> harmony, Dictionary<string, HashSet<string>> claimTypes, IEnumerable<uint> functions)
        {
            Found = found;
            Claims = claims;
            Harmony = harmony;
            ClaimTypes = claimTypes;
            Functions = functions.ToHashSet();
        }

        /// <summary>The start addresses found for each of what the mods claimed, by full name.</summary>
        public Dictionary<string, List<uint>> Starts { get; } = new(StringComparer.Ordinal);

        /// <summary>The finished names, by position in the game's code.</summary>
        public Dictionary<uint, string> Names { get; } = new();

        public ScanResult.Found Found { get; }

        public ClaimSet Claims { get; }

        public List<CodeSpan> Harmony { get; }

        public Dictionary<string, HashSet<string>> ClaimTypes { get; }

        /// <summary>
        /// The changed functions still unnamed. Visit removes each one as it names it, and those
        /// left after a complete walk become nameless.
        /// </summary>
        public HashSet<uint> Functions { get; }

        /// <summary>
        /// Set by Sort after construction, and left null when there was nothing to walk.
        /// </summary>
        public ExiledToolkit.Kit.SlicedJob? Job { get; set; }

        /// <summary>Whether naming stopped on an error, so what it didn't find may yet be there.</summary>
        public bool IsCutShort { get; set; }

        /// <summary>Whether there is anything left to name.</summary>
        public bool IsComplete => ClaimTypes.Count == 0 && Functions.Count == 0;
    }
}
