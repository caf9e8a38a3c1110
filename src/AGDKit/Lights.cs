/*
 * Creates a shadowless point light on a new child object that sits exactly at the parent's origin,
 * and returns it so callers can adjust it further.
 */
using UnityEngine;

namespace AGDKit
{
    /// <summary>Light helpers.</summary>
    public static class Lights
    {
        /// <summary>Adds a shadowless point light as a child of a transform.
        /// E.g. <code>Lights.Point(coreTransform, color, intensity, range)</code> -> What gets lit + color + strength + radius</summary>
        public static Light Point(Transform parent, Color color, float intensity = 1.5f, float range = 3f)
        {
            var go = new GameObject("Light");
            // Passing false keeps the local position zero, so the light sits on the parent rather
            // than at the world origin.
            go.transform.SetParent(parent, false);
            var l = go.AddComponent<Light>();
            l.type = LightType.Point;
            l.color = color;
            l.intensity = intensity;
            l.range = range;
            l.shadows = LightShadows.None;
            return l;
        }
    }
}
