/*
 * Receives UDP datagrams through a chain of asynchronous receives: each callback ends its receive,
 * raises the datagram, then starts the next receive on the same socket. The socket is passed as
 * the callback state and checked against the current field. Once Disconnect clears and closes the
 * socket, the pending callback ends the chain quietly.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace LuaEngine
{
    /// <summary>
    /// Receives datagrams on Port (all addresses) and raises DataReceived for each one, with the
    /// sender's IP and port.
    /// </summary>
    public class UdpRxDataChannel : IDataChannelReceive
    {
        /// <summary>
        /// Compared with each callback's socket; a mismatch means the callback belongs to a closed
        /// socket.
        /// </summary>
        private UdpClient udpClient;
        private bool enabled;

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        public int Id { get; set; } = -1;
        public string Name { get; set; }
        public bool LoggingEnabled { get; set; }
        public int Port { get; set; }
        public bool IsConnected { get; private set; }

        public virtual string Type
        {
            get { return "udp"; }
        }

        /// <summary>
        /// Turning true binds and turning false unbinds; setting the same value again does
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
        /// Binds Port; does nothing while already bound.
        /// </summary>
        public void Connect()
        {
            if (IsConnected)
                return;
            try
            {
                // Set before binding so the catch's Disconnect, which does nothing while
                // IsConnected is false, runs and resets it.
                IsConnected = true;
                // UdpClient(int) binds the port on every local IPv4 address. With Port 0 the
                // system picks a port, while Port still reads 0.
                udpClient = new UdpClient(Port);
                udpClient.BeginReceive(new AsyncCallback(Receive), udpClient);
            }
            catch (Exception ex)
            {
                Disconnect();
                Engine.Logger?.Warn($"{ToString()} An exception occurred while configuring socket", ex);
            }
        }

        private void Receive(IAsyncResult ar)
        {
            UdpClient client = (UdpClient)ar.AsyncState;
            // Overwritten by EndReceive with the datagram's sender.
            IPEndPoint remote = new IPEndPoint(IPAddress.Any, 0);
            byte[] data;
            try
            {
                data = client.EndReceive(ar, ref remote);
            }
            catch (Exception ex)
            {
                // Disconnect closes the socket under the pending receive; that ends the loop.
                if (client != udpClient)
                    return;
                // Only a failure on the current socket is logged. The chain then goes on to the
                // next receive, and nothing is raised for this one.
                Engine.Logger?.Warn($"{ToString()} An exception occurred while receiving", ex);
                data = null;
            }

            if (data != null)
            {
                try
                {
                    if (LoggingEnabled)
                        Engine.Logger?.Debug($"{ToString()} RX:{remote} {Encoding.UTF8.GetString(data)}");
                    // Each datagram is raised whole, so Length equals the array length, and no
                    // parsed Object is set. A handler's fault is logged below and the chain
                    // continues.
                    DataReceived?.Invoke(this, new DataReceivedEventArgs() { Data = data, Length = data.Length, IP = remote.Address.ToString(), Port = remote.Port });
                }
                catch (Exception ex)
                {
                    Engine.Logger?.Warn($"{ToString()} An exception occurred while handling received data", ex);
                }
            }

            try
            {
                // A callback from a socket that Disconnect replaced or closed does not re-arm,
                // which ends the chain.
                if (client == udpClient)
                    client.BeginReceive(new AsyncCallback(Receive), client);
            }
            catch (Exception ex)
            {
                Engine.Logger?.Warn($"{ToString()} An exception occurred while awaiting datagrams", ex);
                // Without a pending receive nothing more would arrive, so the channel unbinds.
                Disconnect();
            }
        }

        public void Disconnect()
        {
            if (IsConnected)
            {
                IsConnected = false;
                var client = udpClient;
                // Cleared before Close, so the pending callback that Close makes fail sees the
                // mismatch and stops quietly.
                udpClient = null;
                client?.Close();
            }
        }

        public override string ToString()
        {
            return String.Format("UDP {0} Port:{1}", Name, Port);
        }
    }
}
