using AGD.ModAPI;
using AGDKit;
using UnityEngine;

namespace ModManager
{
    // What the game's mod loader enables: the kit, the per-mod options and their lobby sync, all undone on disable.
    public class ModEntry
    {
        public void OnEnable(IModContext context)
        {
            Kit.Init(context);
            Options.Load();
            Kit.Host.AddComponent<Driver>();
            Kit.OnShutdown(() => { OptionsNet.Unregister(); Options.Unload(); });
        }

        public void OnDisable() { Kit.Shutdown(); }

        private class Driver : MonoBehaviour
        {
            private void Update()
            {
                OptionsNet.Poll();
                Options.Tick();
                // the main menu's MODS entry (MenuHook) is installed from here once the menu is ready
            }
        }
    }
}
