using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// TCP link that reads in a loop and raises DataReceived for every read. An outgoing client
    /// (made with the empty constructor) connects to IPAddress:Port and tries again after
    /// RetryInterval ms whenever an attempt fails or the link is lost, until Disconnect or
    /// Dispose. A client made from a socket a server accepted reads that socket and, once it
    /// ends, does not retry.
    /// </summary>
    public class TcpRxClientDataChannel : IDataChannelReceive, IDisposable
    {
        private readonly object sync = new object();
        private readonly object sendLock = new object();
        private TcpClient client;
        /// <summary>
        /// The socket a server accepted, read by the first Connect instead of dialling.
        /// </summary>
        private TcpClient acceptedClient;
        private readonly bool accepted;
        private bool running;
        /// <summary>
        /// Bumped by every Connect and Disconnect, so a loop started before a Disconnect sees it
        /// is stale and ends without raising anything more.
        /// </summary>
        private int generation;
        private Timer keepAliveTimer;
        private bool enabled;

        /// <summary>
        /// True until the first connection is made. PathfinderCoreDataChannel queues commands
        /// while an enabled channel has never been connected.
        /// </summary>
        protected bool firstConnect = true;

        public event EventHandler<DataReceivedEventArgs> DataReceived;
        public event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged;
        /// <summary>
        /// Raised when an open link ends, closed by the remote side or broken by an error.
        /// </summary>
        public event EventHandler ConnectionEnded;
        /// <summary>
        /// Raised with the exception of a failed connect attempt or a broken link.
        /// </summary>
        public event EventHandler<Exception> ConnectionException;

        public int Id { get; set; } = -1;
        public string Name { get; set; }
        public bool LoggingEnabled { get; set; }
        public IPAddress IPAddress { get; set; }
        public int Port { get; set; }
        public IPEndPoint RemoteEndpoint { get; private set; }
        /// <summary>
        /// Milliseconds between connect attempts.
        /// </summary>
        public int RetryInterval { get; set; } = 5000;
        /// <summary>
        /// Sent each time the link comes up.
        /// </summary>
        public string InitMsg { get; set; } = "";
        /// <summary>
        /// Read on every tick, so it can be switched while connected.
        /// </summary>
        public bool KeepAliveEnabled { get; set; }
        public string KeepAliveMsg { get; set; } = "";
        /// <summary>
        /// Milliseconds between keep-alive messages, like RetryInterval.
        /// </summary>
        public int KeepAliveInterval { get; set; } = 30000;
        public ConnectionStatus State { get; private set; } = ConnectionStatus.Disconnected;
        public bool IsDisposed { get; private set; }

        public bool IsConnected
        {
            get { return State == ConnectionStatus.Connected; }
        }

        public virtual string Type
        {
            get { return "tcpClient"; }
        }

        /// <summary>
        /// Turning true connects and turning false disconnects; setting the same value again does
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

        public TcpRxClientDataChannel()
        {
        }

        /// <summary>
        /// Wraps a socket a server accepted: IPAddress, Port and RemoteEndpoint are the remote
        /// end's, and Connect starts reading it.
        /// </summary>
        public TcpRxClientDataChannel(TcpClient tcpClient)
        {
            accepted = true;
            acceptedClient = tcpClient;
            RemoteEndpoint = (IPEndPoint)tcpClient.Client.RemoteEndPoint;
            IPAddress = RemoteEndpoint.Address;
            Port = RemoteEndpoint.Port;
        }

        /// <summary>
        /// Starts the connect-and-read loop on its own thread; a second call while it runs does
        /// nothing. Enabled is not consulted, so a caller may connect without enabling. An
        /// accepted socket is already connected, so it is reported Connected before this returns.
        /// </summary>
        public virtual void Connect()
        {
            int gen;
            TcpClient c;
            lock (sync)
            {
                if (IsDisposed || running || (accepted && acceptedClient == null))
                    return;
                running = true;
                gen = ++generation;
                c = acceptedClient;
                acceptedClient = null;
                if (c != null)
                    client = c;
            }

            if (c != null && !(SetState(ConnectionStatus.Connecting, gen) && LinkUp(gen)))
                return;

            var thread = new Thread(() => Run(gen, c));
            thread.IsBackground = true;
            thread.Name = ToString();
            thread.Start();
        }

        private bool IsCurrent(int gen)
        {
            lock (sync)
            {
                return running && gen == generation;
            }
        }

        /// <summary>
        /// Reports the link up, then sends InitMsg and starts the keep-alive.
        /// </summary>
        private bool LinkUp(int gen)
        {
            firstConnect = false;
            if (!SetState(ConnectionStatus.Connected, gen))
                return false;
            if (!string.IsNullOrEmpty(InitMsg))
                Send(InitMsg);
            StartKeepAlive();
            return true;
        }

        /// <summary>
        /// Reads c (an accepted socket already up) or, when c is null, dials IPAddress:Port; after
        /// the link ends, waits RetryInterval and dials again until Disconnect.
        /// </summary>
        private void Run(int gen, TcpClient c)
        {
            while (true)
            {
                bool linkOpen = c != null;
                try
                {
                    if (c == null)
                    {
                        lock (sync)
                        {
                            if (!running || gen != generation)
                                return;
                            c = new TcpClient(IPAddress?.AddressFamily ?? AddressFamily.InterNetwork);
                            client = c;
                        }
                        if (!SetState(ConnectionStatus.Connecting, gen))
                            return;
                        c.Connect(IPAddress, Port);
                        RemoteEndpoint = (IPEndPoint)c.Client.RemoteEndPoint;
                        linkOpen = true;
                        if (!LinkUp(gen))
                            return;
                    }

                    NetworkStream stream = c.GetStream();
                    byte[] buffer = new byte[8192];
                    int length;
                    while ((length = stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        byte[] data = new byte[length];
                        Buffer.BlockCopy(buffer, 0, data, 0, length);
                        OnReceived(data, length);
                    }

                    if (!IsCurrent(gen))
                        return;
                    ConnectionEnded?.Invoke(this, EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    // A Disconnect closes the socket under the read; that is no error to report.
                    if (!IsCurrent(gen))
                        return;
                    ConnectionException?.Invoke(this, ex);
                    if (linkOpen)
                        ConnectionEnded?.Invoke(this, EventArgs.Empty);
                }
                finally
                {
                    StopKeepAlive();
                    lock (sync)
                    {
                        if (client == c)
                            client = null;
                    }
                    c?.Close();
                }
                c = null;

                if (!SetState(ConnectionStatus.Disconnected, gen))
                    return;

                lock (sync)
                {
                    // An accepted socket cannot be dialled again.
                    if (accepted)
                        running = false;
                    if (!running || gen != generation)
                        return;
                    // Disconnect pulses sync, so the wait ends early when retrying stops.
                    Monitor.Wait(sync, Math.Max(0, RetryInterval));
                }
            }
        }

        /// <summary>
        /// Parses and raises one read. A fault in the parser or a handler is logged and the link
        /// stays up.
        /// </summary>
        private void OnReceived(byte[] data, int length)
        {
            try
            {
                if (LoggingEnabled)
                    Engine.Logger?.Debug($"{ToString()} RX:{RemoteEndpoint} {Encoding.UTF8.GetString(data, 0, length)}");

                var args = new DataReceivedEventArgs()
                {
                    Data = data,
                    Length = length,
                    IP = RemoteEndpoint?.Address.ToString(),
                    Port = RemoteEndpoint?.Port ?? Port,
                    Object = ParseData(data, 0, length)
                };
                DataReceived?.Invoke(this, args);
            }
            catch (Exception ex)
            {
                Engine.Logger?.Warn($"{ToString()} An exception occurred while handling received data", ex);
            }
        }

        /// <summary>
        /// Turns a read into the object handed out as DataReceivedEventArgs.Object. Plain TCP data
        /// has no parsed form.
        /// </summary>
        protected virtual object ParseData(byte[] buffer, int offset, int length)
        {
            return null;
        }

        private void SetState(ConnectionStatus status)
        {
            State = status;
            ConnectionStatusChanged?.Invoke(this, new ConnectionStatusChangedEventArgs(status));
        }

        /// <summary>
        /// Sets and raises the state for the loop of the given generation only; false when a
        /// Disconnect has made that loop stale.
        /// </summary>
        private bool SetState(ConnectionStatus status, int gen)
        {
            lock (sync)
            {
                if (!running || gen != generation)
                    return false;
                State = status;
            }
            ConnectionStatusChanged?.Invoke(this, new ConnectionStatusChangedEventArgs(status));
            return true;
        }

        private void StartKeepAlive()
        {
            StopKeepAlive();
            if (KeepAliveInterval <= 0)
                return;
            lock (sync)
            {
                keepAliveTimer = new Timer(_ =>
                {
                    if (KeepAliveEnabled && IsConnected && !string.IsNullOrEmpty(KeepAliveMsg))
                        Send(KeepAliveMsg);
                }, null, KeepAliveInterval, KeepAliveInterval);
            }
        }

        private void StopKeepAlive()
        {
            lock (sync)
            {
                keepAliveTimer?.Dispose();
                keepAliveTimer = null;
            }
        }

        public void Send(byte[] buffer, int offset, int length)
        {
            TcpClient c = client;
            if (c == null || !IsConnected)
                return;
            try
            {
                lock (sendLock)
                {
                    c.GetStream().Write(buffer, offset, length);
                }
                if (LoggingEnabled)
                    Engine.Logger?.Debug($"{ToString()} TX:{RemoteEndpoint} {Encoding.UTF8.GetString(buffer, offset, length)}");
            }
            catch (Exception ex)
            {
                // The read loop sees the broken link and reports it.
                Engine.Logger?.Warn($"{ToString()} An exception occurred while sending", ex);
            }
        }

        public void Send(string message)
        {
            byte[] data = Encoding.UTF8.GetBytes(message);
            Send(data, 0, data.Length);
        }

        /// <summary>
        /// Stops retrying and closes the link; raises Disconnected unless already disconnected.
        /// </summary>
        public void Disconnect()
        {
            TcpClient c;
            lock (sync)
            {
                if (IsDisposed)
                    return;
                running = false;
                generation++;
                c = client ?? acceptedClient;
                client = null;
                acceptedClient = null;
                Monitor.PulseAll(sync);
            }
            StopKeepAlive();
            c?.Close();
            if (State != ConnectionStatus.Disconnected)
                SetState(ConnectionStatus.Disconnected);
        }

        /// <summary>
        /// Disconnects for good: raises Disposed, and the channel cannot be connected again.
        /// </summary>
        public void Dispose()
        {
            if (IsDisposed)
                return;
            Disconnect();
            IsDisposed = true;
            SetState(ConnectionStatus.Disposed);
        }

        public override string ToString()
        {
            return String.Format("{0} {1} {2}:{3}", Type, Name, IPAddress, Port);
        }
    }
}
