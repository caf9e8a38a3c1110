/*
 * Defines the host's options broadcast and the internal option and rarity kind enums.
 */
using FishNet.Broadcast;

namespace ModManager
{
    /// <summary>
    /// What the host runs with, shared to every client as a serialized blob.
    /// </summary>
    public struct OptionsSync : IBroadcast
    {
        public string Blob;
    }

    internal enum OptKind { Number, Toggle, Choice }

    internal enum RarityKind { None, Item }
}
