// Stand-in for Fish-Networking (FishNet): NetworkManager with a ServerManager and a ClientManager in one process.
// Broadcasts are written with the GenericWriter/GenericReader hooks into bytes; the server hands them to each
// connection (the host's own client gets them at once, a remote one keeps them in Received), and a packet from a
// server elsewhere reaches this client through ClientManager.Deliver (not FishNet's API).
using System;
using System.Collections.Generic;
using System.IO;
using FishNet.Broadcast;
using FishNet.Connection;
using FishNet.Managing;
using FishNet.Managing.Client;
using FishNet.Managing.Server;
using FishNet.Serializing;
using FishNet.Transporting;
using UnityEngine;

namespace FishNet
{
    public static class InstanceFinder
    {
        internal static readonly List<NetworkManager> Managers = new List<NetworkManager>();
        public static NetworkManager NetworkManager { get { Managers.RemoveAll(m => m == null); return Managers.Count > 0 ? Managers[0] : null; } }
    }
}

namespace FishNet.Broadcast { public interface IBroadcast { } }

namespace FishNet.Transporting { public enum Channel : byte { Reliable = 0, Unreliable = 1 } }

namespace FishNet.Serializing
{
    public class Writer
    {
        internal readonly MemoryStream Stream = new MemoryStream();
        readonly BinaryWriter _w;
        public Writer() { _w = new BinaryWriter(Stream); }
        public void WriteString(string s) { _w.Write(s != null); if (s != null) _w.Write(s); }
        public void WriteBoolean(bool v) => _w.Write(v);
        public byte[] GetBuffer() { _w.Flush(); return Stream.ToArray(); }
    }
    public class Reader
    {
        readonly BinaryReader _r;
        public Reader(byte[] data) { _r = new BinaryReader(new MemoryStream(data)); }
        public string ReadString() => _r.ReadBoolean() ? _r.ReadString() : null;
        public int ReadInt32() => _r.ReadInt32();
        public bool ReadBoolean() => _r.ReadBoolean();
    }
    public static class GenericWriter<T>
    {
        internal static Action<Writer, T> Write;
        public static void SetWrite(Action<Writer, T> write) => Write = write;
    }
    public static class GenericReader<T>
    {
        internal static Func<Reader, T> Read;
        public static void SetRead(Func<Reader, T> read) => Read = read;
    }
}

namespace FishNet.Connection
{
    /// <summary>A broadcast as it travels: the message type's name and its bytes.</summary>
    public sealed class Packet
    {
        public string Type; public byte[] Data;
        internal static Packet Of<T>(T msg)
        {
            var w = new Writer();
            (GenericWriter<T>.Write ?? throw new InvalidOperationException("no writer for " + typeof(T).Name))(w, msg);
            return new Packet { Type = typeof(T).FullName, Data = w.GetBuffer() };
        }
    }

    public class NetworkConnection
    {
        public int ClientId { get; internal set; }
        public bool IsLocalClient { get; internal set; }
        /// <summary>What the server sent to this (remote) connection.</summary>
        public List<Packet> Received { get; } = new List<Packet>();
    }
}

namespace FishNet.Managing
{
    public sealed class NetworkManager : MonoBehaviour
    {
        public ServerManager ServerManager { get; private set; }
        public ClientManager ClientManager { get; private set; }
        public bool IsServerStarted => ServerManager.Started;
        public bool IsClientStarted => ClientManager.Started;
        void Awake() { ServerManager = new ServerManager(this); ClientManager = new ClientManager(this); InstanceFinder.Managers.Add(this); }
        void OnDestroy() { InstanceFinder.Managers.Remove(this); }
    }
}

namespace FishNet.Managing.Server
{
    public sealed class ServerManager
    {
        readonly NetworkManager _nm;
        int _ids;
        internal ServerManager(NetworkManager nm) { _nm = nm; }
        public bool Started { get; private set; }
        public Dictionary<int, NetworkConnection> Clients { get; } = new Dictionary<int, NetworkConnection>();

        /// <summary>Starts serving; the host's own client, if started, joins as a connection.</summary>
        public bool StartConnection() { Started = true; if (_nm.ClientManager.Started) Join(true); return true; }
        /// <summary>
        /// sendDisconnectMessage is ignored: the connections are just dropped from Clients, while
        /// FishNet can send them a disconnect message first.
        /// </summary>
        public bool StopConnection(bool sendDisconnectMessage = true) { Started = false; Clients.Clear(); return true; }
        /// <summary>Not FishNet's API: a player from elsewhere connects.</summary>
        public NetworkConnection AddRemoteClient() => Join(false);
        internal NetworkConnection Join(bool local)
        {
            var c = new NetworkConnection { ClientId = _ids++, IsLocalClient = local };
            Clients[c.ClientId] = c;
            return c;
        }

        public void Broadcast<T>(T message, bool requireAuthenticated = true, Channel channel = Channel.Reliable) where T : struct, IBroadcast
        {
            // Throws when the server is not started, while FishNet logs a warning and sends
            // nothing.
            if (!Started) throw new InvalidOperationException("Cannot broadcast: the server is not started.");
            var p = Packet.Of(message);
            // requireAuthenticated is ignored and every connection gets the packet; the channel
            // reaches only the host's own client.
            foreach (var c in new List<NetworkConnection>(Clients.Values))
                if (c.IsLocalClient) _nm.ClientManager.Deliver(p, channel); else c.Received.Add(p);
        }
    }
}

namespace FishNet.Managing.Client
{
    public sealed class ClientManager
    {
        readonly NetworkManager _nm;
        readonly Dictionary<string, List<Delegate>> _handlers = new Dictionary<string, List<Delegate>>();
        internal ClientManager(NetworkManager nm) { _nm = nm; }
        public bool Started { get; private set; }

        /// <summary>
        /// Started is true, and the host's connection joins, at once; in FishNet StartConnection
        /// only begins the start, and the client counts as started once the transport reports it.
        /// </summary>
        public bool StartConnection() { Started = true; if (_nm.ServerManager.Started) _nm.ServerManager.Join(true); return true; }
        /// <summary>
        /// Only clears Started: the host's connection stays in ServerManager.Clients, whereas in
        /// FishNet stopping the client disconnects it from the server.
        /// </summary>
        public bool StopConnection() { Started = false; return true; }

        public void RegisterBroadcast<T>(Action<T, Channel> handler, bool requireAuthentication = true) where T : struct, IBroadcast
        {
            if (!_handlers.TryGetValue(typeof(T).FullName, out var l)) _handlers[typeof(T).FullName] = l = new List<Delegate>();
            l.Add(handler);
        }
        public void UnregisterBroadcast<T>(Action<T, Channel> handler) where T : struct, IBroadcast
        {
            if (_handlers.TryGetValue(typeof(T).FullName, out var l)) l.Remove(handler);
        }

        /// <summary>Not FishNet's API: a packet from the server arrives; read with the type's reader and handed to its handlers.</summary>
        public void Deliver(Packet p, Channel channel = Channel.Reliable)
        {
            if (!Started || !_handlers.TryGetValue(p.Type, out var l)) return;
            foreach (var d in l.ToArray())
            {
                var t = d.GetType().GetGenericArguments()[0];
                var read = typeof(GenericReader<>).MakeGenericType(t).GetField("Read", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).GetValue(null) as Delegate
                           ?? throw new InvalidOperationException("no reader for " + t.Name);
                d.DynamicInvoke(read.DynamicInvoke(new Reader(p.Data)), channel);
            }
        }
    }
}
