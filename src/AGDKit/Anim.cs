/*
 * Reads and rebuilds the clip overrides on a held item's AnimatorOverrideController, matching each
 * slot by the name of the original (key) clip. Clip looks up the item through Kit.FindItem and
 * scans its override pairs for a key with that name. Override copies a template's pairs, swaps in
 * replacements by key name, and applies them to a fresh controller. Both methods compare against
 * the key-clip names held in Slots.
 */
using System.Collections.Generic;
using System.Linq;
using UnityEngine;
using Items;

namespace AGDKit
{
    /// <summary>
    /// Helpers for reading and overriding the animation clips of held game items.
    /// </summary>
    public static class Anim
    {
        /// <summary>The four pose slots on the held-item AnimatorOverrideController:
        /// Idle (not interacting), Move (walking), Aim (aiming), Use (interacting, e.g. firing).</summary>
        public static class Slots
        {
            public const string Idle = "root|Idle-NonOrnate";
            public const string Move = "root|ForwardMovement(ArmsTest2)";
            public const string Aim = "Aiming_NoItem";
            public const string Use = "Using_NoItem";
            public const string UsePhase2 = "UsingPhase2_NoItem";
            public const string UsePhase3 = "UsingPhase3_NoItem";
        }

        /// <summary>The clip in a game item's pose slot, falling back to the base clip when no
        /// override is applied to that slot. E.g. <code>Anim.Clip("Briefcase", Anim.Slots.Move)</code></summary>
        public static AnimationClip Clip(string itemName, string slot)
        {
            var item = Kit.FindItem(itemName);
            // A missing item or controller is reported and yields null rather than throwing.
            if (item == null || item.OverrideController == null) { Kit.Warn("Anim.Clip: no item/controller " + itemName); return null; }
            var pairs = new List<KeyValuePair<AnimationClip, AnimationClip>>();
            item.OverrideController.GetOverrides(pairs);
            foreach (var p in pairs)
                if (p.Key != null && p.Key.name == slot) return p.Value ?? p.Key;
            Kit.Warn("Anim.Clip: slot " + slot + " not found on " + itemName);
            return null;
        }

        /// <summary>Builds a new AnimatorOverrideController from a template, mapping slot names to new
        /// clips (unknown slot names are reported). E.g. <code>var oc = Anim.Override(baseOc, new Dictionary&lt;string, AnimationClip&gt;{{Anim.Slots.Use, mine}}, "Mine")</code></summary>
        public static AnimatorOverrideController Override(AnimatorOverrideController baseOc, Dictionary<string, AnimationClip> slots, string name)
        {
            // The new controller wraps the template's underlying controller, so the template's own
            // overrides reach it only through the copied pairs below.
            var oc = new AnimatorOverrideController(baseOc.runtimeAnimatorController) { name = name };
            var pairs = new List<KeyValuePair<AnimationClip, AnimationClip>>();
            baseOc.GetOverrides(pairs);
            for (int i = 0; i < pairs.Count; i++)
            {
                if (pairs[i].Key == null) continue;
                AnimationClip repl;
                // A null replacement leaves the template's current override in place.
                if (slots.TryGetValue(pairs[i].Key.name, out repl) && repl != null)
                    pairs[i] = new KeyValuePair<AnimationClip, AnimationClip>(pairs[i].Key, repl);
            }
            // Every pair is applied, so slots not named in the dictionary keep the template's
            // clips.
            oc.ApplyOverrides(pairs);
            // Keys in pairs are never changed, so a slot name matching no key reveals a typo. For
            // example, {"Foo": clip} warns here but still returns a usable controller.
            foreach (var s in slots.Keys)
                if (!pairs.Any(p => p.Key != null && p.Key.name == s)) Kit.Warn("Anim.Override: unknown slot " + s);
            return oc;
        }
    }
}
