// Stand-in for Steamworks.NET (Steamworks): SteamAPI.Init reads the signed-in user's friends from the file named by
// $STEAMWORKS_FRIENDS (one "<steam id><TAB><persona name>" per line); without it Steam is not running and Init
// fails. Before a successful Init the friend calls throw, as Steamworks.NET does.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Steamworks
{
    public struct CSteamID
    {
        public ulong m_SteamID;
        public CSteamID(ulong id) { m_SteamID = id; }
        public override string ToString() => m_SteamID.ToString();
    }

    [Flags]
    public enum EFriendFlags
    {
        k_EFriendFlagNone = 0, k_EFriendFlagBlocked = 1, k_EFriendFlagFriendshipRequested = 2, k_EFriendFlagImmediate = 4,
        k_EFriendFlagClanMember = 8, k_EFriendFlagOnGameServer = 16, k_EFriendFlagRequestingFriendship = 128, k_EFriendFlagAll = 65535,
    }

    public static class SteamAPI
    {
        internal static List<(CSteamID id, string name)> Friends;
        public static bool Init()
        {
            var file = Environment.GetEnvironmentVariable("STEAMWORKS_FRIENDS");
            if (string.IsNullOrEmpty(file) || !File.Exists(file)) return false;
            Friends = File.ReadAllLines(file).Select(l => l.Split('\t')).Where(p => p.Length == 2 && ulong.TryParse(p[0], out _))
                          .Select(p => (new CSteamID(ulong.Parse(p[0])), p[1])).ToList();
            return true;
        }
        public static void Shutdown() => Friends = null;
        internal static List<(CSteamID id, string name)> Live => Friends ?? throw new InvalidOperationException("Steamworks is not initialized.");
    }

    public static class SteamFriends
    {
        // Every friend in the file is an immediate friend.
        public static int GetFriendCount(EFriendFlags flags) => (flags & EFriendFlags.k_EFriendFlagImmediate) != 0 ? SteamAPI.Live.Count : 0;
        public static CSteamID GetFriendByIndex(int i, EFriendFlags flags) => i >= 0 && i < GetFriendCount(flags) ? SteamAPI.Live[i].id : new CSteamID(0);
        public static string GetFriendPersonaName(CSteamID id) => SteamAPI.Live.FirstOrDefault(f => f.id.m_SteamID == id.m_SteamID).name ?? "";
    }
}
