// Stand-in for the Input System package (UnityEngine.InputSystem): a keyboard is there, a gamepad once added; a
// control's Press() (not the package's API) makes it read as pressed for the current frame.
using System.Collections.Generic;
using UnityEngine.InputSystem.Controls;

namespace UnityEngine.InputSystem
{
    public abstract class InputDevice
    {
        internal readonly List<ButtonControl> controls = new List<ButtonControl>();
        internal T Add<T>(T c) where T : ButtonControl { controls.Add(c); return c; }
    }
    public class Keyboard : InputDevice
    {
        /// <summary>
        /// Starts with a keyboard present. In the package, current stays null until a keyboard
        /// device has been added.
        /// </summary>
        public static Keyboard current { get; internal set; } = new Keyboard();
        public KeyControl escapeKey { get; }
        public KeyControl enterKey { get; }
        public KeyControl spaceKey { get; }
        public KeyControl tabKey { get; }
        /// <summary>
        /// Only these four keys exist here, whereas the package's Keyboard has a KeyControl for
        /// every key.
        /// </summary>
        public Keyboard() { escapeKey = Add(new KeyControl()); enterKey = Add(new KeyControl()); spaceKey = Add(new KeyControl()); tabKey = Add(new KeyControl()); }
    }
    public class Gamepad : InputDevice
    {
        public static Gamepad current { get; internal set; }
        public ButtonControl buttonEast { get; }
        public ButtonControl buttonSouth { get; }
        public ButtonControl startButton { get; }
        public Gamepad() { buttonEast = Add(new ButtonControl()); buttonSouth = Add(new ButtonControl()); startButton = Add(new ButtonControl()); }
    }
    public class Mouse : InputDevice
    {
        public static Mouse current { get; internal set; } = new Mouse();
        public ButtonControl leftButton { get; }
        public ButtonControl rightButton { get; }
        public Mouse() { leftButton = Add(new ButtonControl()); rightButton = Add(new ButtonControl()); }
    }

    public static class InputSystem
    {
        static readonly List<InputDevice> Devices = new List<InputDevice> { Keyboard.current, Mouse.current };
        public static T AddDevice<T>() where T : InputDevice, new()
        {
            var d = new T();
            Devices.Add(d);
            if (d is Keyboard k) Keyboard.current = k;
            if (d is Gamepad g) Gamepad.current = g;
            if (d is Mouse m) Mouse.current = m;
            return d;
        }
        public static void RemoveDevice(InputDevice d)
        {
            Devices.Remove(d);
            if (Keyboard.current == d) Keyboard.current = null;
            if (Gamepad.current == d) Gamepad.current = null;
            if (Mouse.current == d) Mouse.current = null;
        }
        /// <summary>
        /// Clears every wasPressedThisFrame flag at once. The package instead works this flag out
        /// from each control's state changes within the frame.
        /// </summary>
        internal static void EndFrame() { foreach (var d in Devices) foreach (var c in d.controls) c.pressedFrame = false; }
    }
}

namespace UnityEngine.InputSystem.Controls
{
    public class ButtonControl
    {
        internal bool pressedFrame;
        public bool isPressed { get; private set; }
        public bool wasPressedThisFrame => pressedFrame;
        /// <summary>Not the package's API: the control goes down now (until Release), pressed for this frame.</summary>
        public void Press() { isPressed = true; pressedFrame = true; }
        public void Release() => isPressed = false;
    }
    public class KeyControl : ButtonControl { }
}
