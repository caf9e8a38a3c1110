using AGD.ModAPI;
using AGDKit;
using UnityEngine;

namespace ModManager
{
    // What the game's mod loader enables: the kit, the per-mod options, perk tiers and their lobby sync, and the MODS
    // entry of the main menu, all undone on disable.
    public class ModEntry
    {
        public void OnEnable(IModContext context)
        {
            Kit.Init(context);
            Options.Load();
            PerkTiers.Load();
            Kit.Host.AddComponent<Driver>();
            Kit.OnShutdown(() => { MenuHook.Uninstall(); OptionsNet.Unregister(); Options.Unload(); PerkTiers.Unload(); Pending.Clear(); });
        }

        public void OnDisable() { Kit.Shutdown(); }

        private class Driver : MonoBehaviour
        {
            private void Update()
            {
                OptionsNet.Poll();
                Options.Tick();
                PerkTiers.Tick();
                // the MODS entry, once the main menu is built and again after it is loaded anew
                if (!MenuHook.Installed() && MenuHook.Ready(out _)) { MenuHook.Uninstall(); MenuHook.Install(); }
            }
        }
    }
}
