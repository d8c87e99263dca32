// Plain stand-in for the relay libraries (RelayService for the listening side, RelayClient for a
// caller, RelayShared for what both use). The maker's relay server carries packets between a
// shop's back office and remote clients; it commands other machines and is not rebuilt here.
// Nothing is ever connected: Connect/Start answer NoServer/False, Send answers False and no
// packet is ever received, so the code around it runs its "relay server down" paths.
using System;
using System.Collections.Generic;

namespace RelayService
{
    /// <summary>Kinds of packet the relay hands to a listening service.</summary>
    public enum PacketType
    {
        Normal,
        Big,
        TerminateCommand,
        GetAccessList,
        ClientInactive,
        Delivery,
        Denied
    }

    /// <summary>One packet: who sent it (Id), its kind, the payload and the command number.</summary>
    public class Packet
    {
        public int Id { get; set; }
        public PacketType PacketType { get; set; }
        public byte[] Data { get; set; }
        public int Command { get; set; }
    }

    public class ReceivedEventArgs : EventArgs
    {
        public ReceivedEventArgs(Packet packet) { Packet = packet; }
        public Packet Packet { get; private set; }
    }

    /// <summary>The listening side: registers a service at the relay server and answers its clients.</summary>
    public class RelayService : IDisposable
    {
        public event EventHandler<ReceivedEventArgs> Received;

        public bool IsConnected { get; private set; }

        /// <summary>Registers at the relay server; no relay server is reachable here, so False.</summary>
        public bool Start(string ipAddress, int port, string name, string password)
        {
            IsConnected = false;
            return false;
        }

        public void Stop() { IsConnected = false; }

        public bool Send(int command, byte[] data, int id) { return IsConnected; }

        public bool Send(int command, string data, int id) { return IsConnected; }

        protected virtual void OnReceived(ReceivedEventArgs e) { Received?.Invoke(this, e); }

        public void Dispose() { Stop(); }
    }
}

namespace RelayClient
{
    public enum PacketType
    {
        Normal,
        Big,
        TerminateCommand,
        GetAccessList,
        ClientInactive,
        Delivery,
        Denied
    }

    public enum ConnectResult
    {
        Unknown,
        Connected,
        NoServices,
        NoServer,
        Error
    }

    public class Packet
    {
        public int Id { get; set; }
        public PacketType PacketType { get; set; }
        public byte[] Data { get; set; }
        public int Command { get; set; }
    }

    public class ReceivedEventArgs : EventArgs
    {
        public ReceivedEventArgs(Packet packet) { Packet = packet; }
        public Packet Packet { get; private set; }
    }

    /// <summary>A service the relay server grants this client: its id and its name.</summary>
    public class Service
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    /// <summary>The calling side: connects to the relay server and talks to the services it may reach.</summary>
    public class RelayClient : IDisposable
    {
        public event EventHandler<ReceivedEventArgs> Received;

        public List<Service> AccessList { get; } = new List<Service>();

        /// <summary>No relay server is reachable here: always NoServer.</summary>
        public ConnectResult Connect(string ipAddress, int port, bool compress, string name, string password)
        {
            return ConnectResult.NoServer;
        }

        public bool Send(int command, string data, int id) { return false; }

        public bool Send(int command, byte[] data, int id) { return false; }

        public void Disconnect() { AccessList.Clear(); }

        protected virtual void OnReceived(ReceivedEventArgs e) { Received?.Invoke(this, e); }

        public void Dispose() { Disconnect(); }
    }
}
