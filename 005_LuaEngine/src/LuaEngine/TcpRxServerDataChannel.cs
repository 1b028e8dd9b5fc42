/*
 * Listens for TCP connections, wraps each accepted socket in a client channel and relays its data
 * and its departure through this server's own events. One accept is pending at a time. Its
 * callback lists the new client, starts it, then starts the next accept on the same listener, as
 * long as that listener is still the current one. The listener reference acts as the token:
 * Disconnect clears it, so late callbacks from a stopped listener end quietly. The clients list is
 * locked around every read and change made here, and a static count sums the clients of all server
 * instances.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// TCP server that accepts clients as TcpRxClientDataChannel and raises their data with the
    /// server as sender, so a handler sees which server it came through and finds the client in
    /// clients by e.Port.
    /// </summary>
    public class TcpRxServerDataChannel : IDataChannelReceive
    {
        /// <summary>
        /// Null while stopped. Compared with the listener carried in each accept callback, to tell
        /// a current callback from one left over after Disconnect or a restart.
        /// </summary>
        private TcpListener server;
        private bool enabled;
        /// <summary>
        /// Shared by every instance and changed only through Interlocked, since accept callbacks
        /// and client read threads run on different threads. Each accepted client adds one, and its
        /// first removal from clients takes one off.
        /// </summary>
        private static int totalConnectedClients;

        /// <summary>
        /// Locked by each method here that reads or changes it. BroadcastMessage and Disconnect
        /// work on a copy, so sends and client calls run outside the lock.
        /// </summary>
        public List<TcpRxClientDataChannel> clients = new List<TcpRxClientDataChannel>();

        public event EventHandler<DataReceivedEventArgs> DataReceived;
        public event EventHandler<TcpRxClientDataChannel> NewClientConnected;
        /// <summary>
        /// Raised with this server's client count whenever a client comes or goes.
        /// </summary>
        public event EventHandler<ConnectedClientChangedEventArgs> ConnectedClientChanged;

        /// <summary>
        /// Clients connected to all servers together.
        /// </summary>
        public static int TotalConnectedClients
        {
            get { return totalConnectedClients; }
        }

        public int Id { get; set; } = -1;
        public string Name { get; set; }
        public bool LoggingEnabled { get; set; }
        public IPAddress BindAddress { get; set; } = IPAddress.Any;
        public bool IsConnected { get; private set; }

        public int Port { get; set; }

        public virtual string Type
        {
            get { return "tcpServer"; }
        }

        /// <summary>
        /// Turning true starts listening and turning false stops; setting the same value again does
        /// nothing.
        /// </summary>
        public bool Enabled
        {
            get
            {
                return enabled;
            }
            set
            {
                if (enabled != value)
                {
                    enabled = value;
                    if (value)
                        Connect();
                    else
                        Disconnect();
                }
            }
        }

        /// <summary>
        /// Listens on BindAddress:Port; does nothing while already listening.
        /// </summary>
        public void Connect()
        {
            // Port 0 throws before any state changes, while socket failures below are only logged.
            if (Port == 0) throw new Exception("Port not set");
            if (IsConnected)
                return;
            try
            {
                // Set before the listener starts so that the catch's Disconnect, which does
                // nothing while IsConnected is false, actually runs, resets the flag and stops a
                // half-built listener.
                IsConnected = true;
                server = new TcpListener(BindAddress, Port);
                server.Start();
                // The listener is passed as the callback state, so each callback knows which
                // listener it served.
                server.BeginAcceptTcpClient(new AsyncCallback(AcceptTcpClient), server);
            }
            catch (Exception ex)
            {
                Disconnect();
                Engine.Logger?.Warn($"{ToString()} An exception occurred while configuring socket", ex);
            }
        }

        public void BroadcastMessage(string msg)
        {
            TcpRxClientDataChannel[] all;
            lock (clients)
            {
                // The copy lets clients be added or removed while messages go out, without holding
                // the lock during network writes.
                all = clients.ToArray();
            }
            if (LoggingEnabled && all.Length > 0)
                Engine.Logger?.Debug($"{ToString()} TX:ALL CLIENTS {msg}");

            foreach (var client in all)
            {
                if (client.IsConnected)
                    client.Send(msg);
            }
        }

        /// <summary>
        /// The client is listed before it starts reading, so its first data already finds it in
        /// clients.
        /// </summary>
        private void AcceptTcpClient(IAsyncResult ar)
        {
            TcpListener listener = (TcpListener)ar.AsyncState;
            try
            {
                // Throws once the listener is stopped, which is how the pending accept ends after
                // Disconnect.
                TcpClient tcpClient = listener.EndAcceptTcpClient(ar);
                var channel = new TcpRxClientDataChannel(tcpClient);

                channel.DataReceived += RxClient_DataReceived;
                channel.ConnectionException += RxClient_ConnectionException;
                channel.ConnectionEnded += RxClient_ConnectionEnded;
                int count;
                // The count is read inside the same lock as the Add, so the number raised below
                // matches the list right after this client joined. For example, it is 2 when one
                // client was already listed.
                lock (clients)
                {
                    clients.Add(channel);
                    count = clients.Count;
                }
                Interlocked.Increment(ref totalConnectedClients);
                // An accepted socket is reported Connected and its read thread started before this
                // returns, with the handlers above already attached.
                channel.Connect();
                NewClientConnected?.Invoke(this, channel);

                if (LoggingEnabled) Engine.Logger?.Info($"{ToString()} Accepted connection from {channel.RemoteEndpoint}");
                ConnectedClientChanged?.Invoke(this, new ConnectedClientChangedEventArgs(count));
            }
            catch (Exception ex)
            {
                // A stale listener failing is expected after Disconnect or a restart. It is
                // neither logged nor re-armed.
                if (listener != server)
                    return;
                Engine.Logger?.Warn($"{ToString()} An exception occured while accepting connection", ex);
            }
            // Resume accepting connections
            try
            {
                // A failure on the current listener still falls through to here, so one bad accept
                // does not stop the server taking new clients.
                if (listener == server)
                    listener.BeginAcceptTcpClient(new AsyncCallback(AcceptTcpClient), listener);
            }
            catch (Exception ex)
            {
                Engine.Logger?.Warn($"{ToString()} An exception occured while awaiting connections", ex);
                // Without a pending accept no client could join, so the server stops entirely.
                Disconnect();
            }
        }

        private void RxClient_ConnectionException(object sender, Exception e)
        {
            Engine.Logger?.Info($"{ToString()} Exception from client {((TcpRxClientDataChannel)sender).RemoteEndpoint}", e);
        }

        private void RxClient_ConnectionEnded(object sender, EventArgs e)
        {
            // Reached both when the remote side closes and after a read error, since the client
            // raises ConnectionEnded in either case.
            var socket = (TcpRxClientDataChannel)sender;
            Engine.Logger?.Info($"{ToString()} Connection ended {socket.RemoteEndpoint}");
            RemoveClient(socket);
        }

        private void RemoveClient(TcpRxClientDataChannel socket)
        {
            int count;
            lock (clients)
            {
                // Remove returns false for a client already gone, so a second removal neither
                // changes the static count nor raises the event again.
                if (!clients.Remove(socket))
                    return;
                count = clients.Count;
            }
            Interlocked.Decrement(ref totalConnectedClients);
            ConnectedClientChanged?.Invoke(this, new ConnectedClientChangedEventArgs(count));
        }

        private void RxClient_DataReceived(object sender, DataReceivedEventArgs e)
        {
            if (LoggingEnabled) Engine.Logger?.Debug($"{ToString()} RX:{e.Source} {Encoding.UTF8.GetString(e.Data, 0, e.Length)}");
            // e is passed on unchanged; only the sender becomes this server.
            DataReceived?.Invoke(this, e);
        }

        /// <summary>
        /// Stops listening and closes every client.
        /// </summary>
        public void Disconnect()
        {
            if (IsConnected)
            {
                IsConnected = false;
                var listener = server;
                // Cleared before Stop, so the accept callback that the stop makes fail finds
                // listener != server and returns without logging or re-arming.
                server = null;
                listener?.Stop();
                TcpRxClientDataChannel[] all;
                lock (clients)
                {
                    all = clients.ToArray();
                }
                foreach (var client in all)
                {
                    // Detached before the client disconnects, so the removal is done here by the
                    // RemoveClient call below.
                    client.ConnectionEnded -= RxClient_ConnectionEnded;
                    client.Disconnect();
                    RemoveClient(client);
                }
            }
        }

        public override string ToString()
        {
            return String.Format("TCP Server {0} Port:{1}", Name, Port);
        }
    }
}
