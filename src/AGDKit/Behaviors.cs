/*
 * Three independent MonoBehaviours animate their own object every frame and share no state. Spin
 * rotates it, Bob moves its local position along a sine wave, and Glow pulses the emission colour
 * of its renderer's material. In Bob and Glow, Frequency is cycles per second because the sine
 * argument is time * Frequency * 2π.
 */
using UnityEngine;
using FishNet.Transporting;
using FishNet.Connection;
using UrbanNightmare;
using Items;

namespace AGDKit
{
    /// <summary>Continuously rotates around an axis.</summary>
    public class Spin : MonoBehaviour
    {
        public Vector3 Axis = Vector3.up;
        public float Speed = 360f;
        /// <summary>
        /// Multiplying by deltaTime makes Speed degrees per second; the default 360 is one full
        /// turn a second.
        /// </summary>
        void Update() { transform.Rotate(Axis, Speed * Time.deltaTime, Space.Self); }
    }

    /// <summary>Gentle bob around the starting position. Good for a name card or a floating icon.</summary>
    public class Bob : MonoBehaviour
    {
        public Vector3 Direction = Vector3.up;
        public float Amplitude = 0.05f;
        public float Frequency = 1.5f;
        Vector3 _start;
        /// <summary>
        /// The start point is captured once, so moving the object later makes the bob snap back
        /// around the old spot.
        /// </summary>
        void Awake() { _start = transform.localPosition; }
        void Update() { transform.localPosition = _start + Direction * Mathf.Sin(Time.time * Frequency * Mathf.PI * 2f) * Amplitude; }
    }

    /// <summary>Pulses an emission color on the object's material. Good for a glowing vial or a signature charm.</summary>
    public class Glow : MonoBehaviour
    {
        public Color Color = Color.cyan;
        public float Min = 0.5f;
        public float Max = 2.0f;
        public float Frequency = 1.0f;
        Material _m;
        void Awake()
        {
            var r = GetComponent<Renderer>();
            // Reading material gives this renderer its own copy, so shared materials elsewhere do
            // not pulse; the keyword must be on for _EmissionColor to show.
            if (r != null) { _m = r.material; _m.EnableKeyword("_EMISSION"); }
        }
        void Update()
        {
            if (_m == null) return;
            // k swings between Min and Max, 0.5 to 2 by default, once per cycle.
            float k = Mathf.Lerp(Min, Max, 0.5f + 0.5f * Mathf.Sin(Time.time * Frequency * Mathf.PI * 2f));
            _m.SetColor("_EmissionColor", Color * k);
        }
    }
}
