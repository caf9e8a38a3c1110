// Stand-in for FMOD (core API), FMOD.Studio (buses) and FMODUnity.RuntimeManager. Nothing is heard: createSound reads
// the file's header (WAV, or any other file as an opaque sample) and a channel keeps its settings; it plays for the
// sound's length in real time (a loop until stopped). Every bus path "bus:/..." exists.
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace FMOD
{
    public enum RESULT { OK, ERR_FILE_NOTFOUND = 18, ERR_FORMAT = 19, ERR_INVALID_HANDLE = 30, ERR_INVALID_PARAM = 31 }

    [global::System.Flags]
    public enum MODE : uint
    {
        DEFAULT = 0, LOOP_OFF = 1, LOOP_NORMAL = 2, LOOP_BIDI = 4, _2D = 8, _3D = 16, CREATESTREAM = 128, CREATESAMPLE = 256,
        _3D_LINEARROLLOFF = 0x00200000, _3D_LINEARSQUAREROLLOFF = 0x00400000,
    }

    public struct VECTOR { public float x, y, z; }

    internal sealed class SoundData { public string Name; public MODE Mode; public float Min = 1, Max = 10000, Length; public bool Released; }
    internal sealed class ChannelData
    {
        public SoundData Sound; public ChannelGroup Group; public bool Paused, Stopped; public float Volume = 1, Pitch = 1, Min, Max;
        public MODE Mode; public int Loops; public VECTOR Pos, Vel;
        public global::System.Diagnostics.Stopwatch Clock = new global::System.Diagnostics.Stopwatch();
    }
    internal static class Handles
    {
        public static readonly List<object> All = new List<object> { null };
        public static int Add(object o) { All.Add(o); return All.Count - 1; }
        public static T Get<T>(int h) where T : class => h > 0 && h < All.Count ? All[h] as T : null;
    }

    public struct Sound
    {
        internal int h;
        SoundData D => Handles.Get<SoundData>(h);
        public bool hasHandle() => h != 0;
        public RESULT release() { if (D == null) return RESULT.ERR_INVALID_HANDLE; D.Released = true; return RESULT.OK; }
        public RESULT set3DMinMaxDistance(float min, float max) { if (D == null) return RESULT.ERR_INVALID_HANDLE; D.Min = min; D.Max = max; return RESULT.OK; }
        public RESULT get3DMinMaxDistance(out float min, out float max) { min = D?.Min ?? 0; max = D?.Max ?? 0; return D == null ? RESULT.ERR_INVALID_HANDLE : RESULT.OK; }
        public RESULT getName(out string name, int namelen) { name = D == null ? "" : Path.GetFileName(D.Name); return D == null ? RESULT.ERR_INVALID_HANDLE : RESULT.OK; }
        public RESULT getMode(out MODE mode) { mode = D?.Mode ?? 0; return D == null ? RESULT.ERR_INVALID_HANDLE : RESULT.OK; }
        public RESULT getLength(out uint ms) { ms = (uint)((D?.Length ?? 0) * 1000); return D == null ? RESULT.ERR_INVALID_HANDLE : RESULT.OK; }
    }

    public struct ChannelGroup
    {
        internal string name;
        public bool hasHandle() => name != null;
        public RESULT getName(out string n, int namelen) { n = name ?? ""; return RESULT.OK; }
    }

    public struct Channel
    {
        internal int h;
        ChannelData D => Handles.Get<ChannelData>(h);
        RESULT Do(global::System.Action<ChannelData> a) { var d = D; if (d == null) return RESULT.ERR_INVALID_HANDLE; a(d); return RESULT.OK; }
        public bool hasHandle() => h != 0;
        public RESULT setVolume(float v) => Do(d => d.Volume = v);
        public RESULT getVolume(out float v) { v = D?.Volume ?? 0; return Do(_ => { }); }
        public RESULT setPitch(float p) => Do(d => d.Pitch = p);
        public RESULT getPitch(out float p) { p = D?.Pitch ?? 0; return Do(_ => { }); }
        public RESULT setPaused(bool p) => Do(d => { d.Paused = p; if (p) d.Clock.Stop(); else d.Clock.Start(); });
        public RESULT getPaused(out bool p) { p = D?.Paused ?? false; return Do(_ => { }); }
        public RESULT setMode(MODE m) => Do(d => d.Mode = m);
        public RESULT getMode(out MODE m) { m = D?.Mode ?? 0; return Do(_ => { }); }
        public RESULT setLoopCount(int n) => Do(d => d.Loops = n);
        public RESULT set3DMinMaxDistance(float min, float max) => Do(d => { d.Min = min; d.Max = max; });
        public RESULT set3DAttributes(ref VECTOR pos, ref VECTOR vel) { var p = pos; var v = vel; return Do(d => { d.Pos = p; d.Vel = v; }); }
        public RESULT get3DAttributes(out VECTOR pos, out VECTOR vel) { pos = D?.Pos ?? default; vel = D?.Vel ?? default; return Do(_ => { }); }
        public RESULT getChannelGroup(out ChannelGroup g) { g = D?.Group ?? default; return Do(_ => { }); }
        public RESULT getCurrentSound(out Sound s) { var d = D; s = new Sound { h = d == null ? 0 : Handles.All.IndexOf(d.Sound) }; return Do(_ => { }); }
        public RESULT stop() => Do(d => d.Stopped = true);
        public RESULT isPlaying(out bool playing)
        {
            var d = D;
            bool loop = d != null && ((d.Mode | d.Sound.Mode) & MODE.LOOP_NORMAL) != 0 && d.Loops != 0;
            playing = d != null && !d.Stopped && !d.Sound.Released && (loop || d.Clock.Elapsed.TotalSeconds * d.Pitch < d.Sound.Length);
            return d == null ? RESULT.ERR_INVALID_HANDLE : RESULT.OK;
        }
    }

    public struct System
    {
        internal bool studio;
        public RESULT createSound(string name, MODE mode, out Sound sound)
        {
            sound = default;
            if (!File.Exists(name)) return RESULT.ERR_FILE_NOTFOUND;
            var b = File.ReadAllBytes(name);
            float length = 0;
            if (b.Length >= 44 && b[0] == 'R' && b[1] == 'I' && b[2] == 'F' && b[3] == 'F')
            {
                if (b[8] != 'W' || b[9] != 'A' || b[10] != 'V' || b[11] != 'E') return RESULT.ERR_FORMAT;
                int byteRate = global::System.BitConverter.ToInt32(b, 28);
                length = byteRate > 0 ? (b.Length - 44) / (float)byteRate : 0;
            }
            sound = new Sound { h = Handles.Add(new SoundData { Name = name, Mode = mode, Length = length }) };
            return RESULT.OK;
        }
        public RESULT playSound(Sound sound, ChannelGroup group, bool paused, out Channel channel)
        {
            channel = default;
            var s = Handles.Get<SoundData>(sound.h);
            if (s == null || s.Released) return RESULT.ERR_INVALID_HANDLE;
            var d = new ChannelData { Sound = s, Group = group.hasHandle() ? group : new ChannelGroup { name = "Master" }, Paused = paused, Mode = s.Mode, Min = s.Min, Max = s.Max };
            if (!paused) d.Clock.Start();
            channel = new Channel { h = Handles.Add(d) };
            return RESULT.OK;
        }
        public RESULT getMasterChannelGroup(out ChannelGroup g) { g = new ChannelGroup { name = "Master" }; return RESULT.OK; }
        public RESULT update() => RESULT.OK;
    }
}

namespace FMOD.Studio
{
    public struct Bus
    {
        internal string path; internal bool locked;
        public bool isValid() => path != null;
        public RESULT lockChannelGroup() { locked = true; return isValid() ? RESULT.OK : RESULT.ERR_INVALID_HANDLE; }
        public RESULT getChannelGroup(out ChannelGroup group)
        {
            group = locked ? new ChannelGroup { name = path.Substring(path.LastIndexOf('/') + 1) } : default;
            return locked ? RESULT.OK : RESULT.ERR_INVALID_HANDLE;   // Studio builds a bus's group only once locked
        }
    }
    public struct System
    {
        public RESULT flushCommands() => RESULT.OK;
    }
}

namespace FMODUnity
{
    public static class RuntimeManager
    {
        public static FMOD.System CoreSystem => new FMOD.System();
        public static FMOD.Studio.System StudioSystem => new FMOD.Studio.System();
        public static FMOD.Studio.Bus GetBus(string path)
        {
            if (path == null || !path.StartsWith("bus:/")) throw new BusNotFoundException(path);
            return new FMOD.Studio.Bus { path = path };
        }
    }
    public class BusNotFoundException : global::System.Exception { public BusNotFoundException(string path) : base("[FMOD] Bus not found '" + path + "'") { } }
}
