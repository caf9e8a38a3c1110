/*
 * Loads wav files into FMOD sample sounds and plays them on Studio bus channel groups, either
 * placed in the world or flat. Load caches decoded sounds by path and mode. It registers a single
 * shutdown hook that releases every cached sound and clears both caches. Group resolves a bus name
 * to its core channel group and caches only the ones it resolves. Each play method starts its
 * channel paused, sets its attributes, then unpauses it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using FMOD;
using FMODUnity;
using UnityEngine;

namespace AGDKit
{
    /// <summary>
    /// Audio: plays any wav, in-world or 2D, through FMOD — the same engine the game uses.
    ///
    /// <para>Decoded sounds are cached for the session and released on shutdown. 3D sounds get
    /// a spatial channel (positioned, attenuated with distance); 2D sounds get none, so they
    /// are heard at any distance — use that for confirmations and notices.</para>
    /// </summary>
    public static class Sfx
    {
        // The buses sounds are played on, from the Studio bus tree.
        public const string DiegeticBus = "bus:/SFX/SFX_Diegetic";   // in-world sounds
        public const string UiBus = "bus:/SFX/SFX_UI";               // 2D sounds

        /// <summary>
        /// Keyed by relative path plus a "|3d" or "|2d" suffix, because the same file decoded in
        /// each mode is a different Sound.
        /// </summary>
        private static readonly Dictionary<string, Sound> _sounds = new Dictionary<string, Sound>();
        /// <summary>
        /// Holds only groups that resolved; the master fallback is never stored, so a failed bus is
        /// retried on the next call.
        /// </summary>
        private static readonly Dictionary<string, ChannelGroup> _groups = new Dictionary<string, ChannelGroup>();
        /// <summary>
        /// Set when the shutdown hook is registered, so repeated loads register it once; the hook
        /// clears it again so loading after shutdown re-registers.
        /// </summary>
        private static bool _hooked;

        public static Sound Load(string relative, bool threeD = true)
        {
            // Example: Load("door.wav") and Load("door.wav", false) give keys "door.wav|3d" and
            // "door.wav|2d", so two separate sounds are cached.
            var key = relative + (threeD ? "|3d" : "|2d");
            if (_sounds.TryGetValue(key, out var cached)) return cached;

            var path = Kit.Asset(relative);
            // A missing file returns a default Sound with no handle, and callers stop on that
            // check.
            if (!File.Exists(path)) { Kit.Warn("missing sound " + path); return default; }

            // CREATESAMPLE decodes the whole file into memory up front, which suits short repeated
            // effects.
            var mode = MODE.LOOP_OFF | MODE.CREATESAMPLE | (threeD ? MODE._3D | MODE._3D_LINEARSQUAREROLLOFF : MODE._2D);
            var r = RuntimeManager.CoreSystem.createSound(path, mode, out var sound);
            if (r != RESULT.OK) { Kit.Warn("FMOD createSound " + relative + ": " + r); return sound; }

            // Within 2 units the sound plays at full volume, and it rolls off by the
            // squared-linear curve until it is silent at 60; PlayLoop overrides these bounds per
            // channel.
            if (threeD) sound.set3DMinMaxDistance(2f, 60f);

            _sounds[key] = sound;
            if (!_hooked)
            {
                _hooked = true;
                Kit.OnShutdown(() =>
                {
                    foreach (var kv in _sounds) kv.Value.release();
                    _sounds.Clear();
                    // Group handles belong to the running Studio system, so they are dropped along
                    // with the sounds.
                    _groups.Clear();   // rebuilt on demand
                    _hooked = false;
                });
            }
            return sound;
        }

        /// <summary>The channel group for a given Studio bus. Cached; falls back to the
        /// master group if the bus can't be resolved.</summary>
        private static ChannelGroup Group(string bus)
        {
            if (_groups.TryGetValue(bus, out var cached)) return cached;
            try
            {
                var b = RuntimeManager.GetBus(bus);
                // Locking the channel group makes Studio create it, and the flush applies that
                // queued command before getChannelGroup reads it.
                b.lockChannelGroup();                 // Studio system is async; force the map built
                RuntimeManager.StudioSystem.flushCommands();
                if (b.getChannelGroup(out var g) == RESULT.OK) { _groups[bus] = g; return g; }
            }
            catch (Exception e) { Kit.Warn("bus " + bus + ": " + e.Message); }
            RuntimeManager.CoreSystem.getMasterChannelGroup(out var master);
            return master;
        }

        /// <summary>Fire-and-forget spatial one-shot at a world position. The sound is
        /// created paused on the diegetic bus and unpaused once positioned.</summary>
        public static Channel Play(string relative, Vector3 position, float volume = 1f, float pitch = 1f)
        {
            var sound = Load(relative);
            // Returns a default Channel with no handle, for which IsPlaying reports false.
            if (!sound.hasHandle()) return default;

            // Starting paused means the position, volume and pitch are all in place before the
            // first sample is heard.
            RuntimeManager.CoreSystem.playSound(sound, Group(DiegeticBus), true, out var ch);
            var pos = new VECTOR { x = position.x, y = position.y, z = position.z };
            var vel = new VECTOR();
            ch.set3DAttributes(ref pos, ref vel);
            ch.setVolume(volume);
            ch.setPitch(pitch);
            ch.setPaused(false);
            return ch;
        }

        /// <summary>A looping, positioned sound — for continuous sources.
        /// The channel follows its emitter when you call <see cref="SetPosition"/>.</summary>
        public static Channel PlayLoop(string relative, Vector3 position, float volume = 1f,
                                       float minDist = 4f, float maxDist = 45f)
        {
            var sound = Load(relative);
            if (!sound.hasHandle()) return default;

            RuntimeManager.CoreSystem.playSound(sound, Group(DiegeticBus), true, out var ch);
            ch.setMode(MODE.LOOP_NORMAL);
            // A count of -1 loops forever; the channel plays until it is stopped.
            ch.setLoopCount(-1);
            ch.set3DMinMaxDistance(minDist, maxDist);
            SetPosition(ch, position);
            ch.setVolume(volume);
            ch.setPaused(false);
            return ch;
        }

        /// <summary>Move a (looping) 3D channel — call each frame while it plays.</summary>
        public static void SetPosition(Channel ch, Vector3 position)
        {
            var pos = new VECTOR { x = position.x, y = position.y, z = position.z };
            var vel = new VECTOR();
            ch.set3DAttributes(ref pos, ref vel);
        }

        /// <summary>True while a channel is still sounding (false once it's finished or stopped).</summary>
        public static bool IsPlaying(Channel ch)
        {
            // Stops at the first false test; FMOD reports a finished or stolen channel's handle as
            // invalid, which also yields false.
            return ch.hasHandle() && ch.isPlaying(out var playing) == RESULT.OK && playing;
        }

        /// <summary>A 2D sound, heard equally at any distance, played on the UI SFX bus.
        /// Every play is a new channel; the channel is returned.</summary>
        public static Channel Play2D(string relative, float volume = 1f, float pitch = 1f)
        {
            var sound = Load(relative, threeD: false);
            if (!sound.hasHandle()) return default;

            // The sound was loaded in 2D mode, so no position is set and distance has no effect.
            RuntimeManager.CoreSystem.playSound(sound, Group(UiBus), true, out var ch);
            ch.setVolume(volume);
            ch.setPitch(pitch);
            ch.setPaused(false);
            return ch;
        }
    }
}
