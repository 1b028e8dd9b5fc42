/*
 * Pairs two redundant nodes: each dials its peer with a TCP client and listens for the peer with a
 * TCP server, and they exchange '#'-separated text messages wrapped in angle brackets. Start
 * builds both channels and a timer that falls back to PreferredState. It also launches a
 * background watcher that resolves the bind adapter's IPv4 address, starts listening, retries with
 * backoff and reruns on network changes. The client opens with INIT_CONNECT, the server greets and
 * then periodically sends HEARTBEAT_TX, and both receive handlers answer heartbeats with
 * HEARTBEAT_ACK. In auto mode, peers claiming the same role are resolved by comparing bound
 * addresses so only one switches, and a standby becomes main when its outbound link drops. Status
 * and ControlMode are lock-guarded; changing them raises events and can broadcast the new state to
 * accepted clients.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Timers;
using log4net;
using LuaEngine;




namespace MivoTec
{
    /// <summary>
    /// One instance per node; the Enabled setter drives Start and teardown, and Dispose releases
    /// timers and channels.
    /// </summary>
    public class MivoTecServer : IDisposable
    {
        /// <summary>
        /// The peer's listening endpoint that tcpClient dials; ConnectAddress and ConnectPort copy
        /// changes into a live client.
        /// </summary>
        private IPAddress _connectaddress = IPAddress.Parse("127.0.0.1");
        private int _connectport = 10001;
        private int _bindport = 10000;
        /// <summary>
        /// Local IPv4 the server binds to and every outgoing message advertises as BINDADDRESS; the
        /// adapter watcher replaces it, and the address tie-breaks compare against it.
        /// </summary>
        private IPAddress _address = IPAddress.Parse("127.0.0.1");
        public static ILog Logger { get; set; }
        public bool _enabled;
        /// <summary>
        /// Starts as intimeout until the initial timer or a peer message assigns a role; Status
        /// reads and writes it under _statusLock.
        /// </summary>
        private ServerStatus _status = ServerStatus.intimeout;
        private readonly object _statusLock = new object();

        private readonly object _controlModeLock = new object();
        /// <summary>
        /// Starts manual, so the auto-only role changes stay off until the mode is set to auto
        /// locally or copied from a peer while standby.
        /// </summary>
        private ControlMode _controlmode = ControlMode.manual;
        /// <summary>
        /// True after Start has built the channels, false after Enabled is set to false.
        /// </summary>
        public bool IsRunning;
        /// <summary>
        /// Seconds before initialTimeout applies PreferredState; Start multiplies by 1000, so the
        /// default 10 gives a 10,000 ms timer.
        /// </summary>
        private int _timeout = 10;
        /// <summary>
        /// Created in Start and cleared by its own tick or by the first Status assignment,
        /// whichever comes first, so a role decided by a peer is not overwritten by PreferredState.
        /// </summary>
        public Timer initialTimeout;
        /// <summary>
        /// Last state reported by the outbound client channel, updated in
        /// TcpClient_ConnectionStatusChanged.
        /// </summary>
        public ConnectionStatus AltServerConnectionStatus;
        /// <summary>
        /// Holds the per-client heartbeat timers from ConnectedClient; always locked because timer
        /// ticks remove entries on their own threads while Enabled=false and Dispose clear the
        /// list.
        /// </summary>
        private List<Timer> dataTimers = new List<Timer>(); //timers to keep track of
        public Dictionary<MivoTecServer, ConnectionStatus> channelStates = new Dictionary<MivoTecServer, ConnectionStatus>(); //track connection of connections
        public Dictionary<MivoTecServer, DateTime> channelConnectionTimes = new Dictionary<MivoTecServer, DateTime>();
        /// <summary>
        /// Adapter Id as given to BindAdapter; matching against NetworkInterface.Id ignores braces
        /// and case.
        /// </summary>
        private string adapterid;

        // simple exponential backoff while the adapter is down
        private readonly TimeSpan _minBackoff = TimeSpan.FromSeconds(1);
        /// <summary>
        /// With a 1 s minimum and 30 s maximum the watcher waits 1, 2, 4, 8, 16 and then 30 s
        /// between attempts.
        /// </summary>
        private readonly TimeSpan _maxBackoff = TimeSpan.FromSeconds(30);



        // --- Adapter/IP resolution & rebind support ---
        private TcpRxClientDataChannel tcpClient;
        private TcpRxServerDataChannel tcpServer;
        private bool _loggingEnabled;
        public string WhoIsMain;
        /// <summary>
        /// Defaults to standby, the zero value of ServerStatus, until assigned; INIT_CONNECT
        /// announces it and the initial timer applies it.
        /// </summary>
        private ServerStatus _preferredState;
        /// <summary>
        /// Each KickAdapterResolution cancels the previous source and makes a new one, so only the
        /// latest watcher loop keeps running.
        /// </summary>
        private System.Threading.CancellationTokenSource _adapterCts;
        /// <summary>
        /// Keeps NetworkAddressChanged subscribed at most once per instance.
        /// </summary>
        private bool _networkHooked;

        /// <summary>
        /// All three events are raised synchronously by whatever changed the value, which may be a
        /// timer tick or a channel callback rather than the caller's thread.
        /// </summary>
        public event EventHandler<RedundancyStatusChangedEventArgs> StatusChanged;
        public event EventHandler<ConnectionStatusChangedEventArgs> ConnectedChanged;
        public event EventHandler<ControlModeChangedEventArgs> ControlModeChanged;

        public IPAddress ConnectAddress { get => _connectaddress; set { _connectaddress = value; if (tcpClient != null) tcpClient.IPAddress = value; } }
        public int Timeout { get => _timeout; set => _timeout = value; }

        public ControlMode ControlMode
        {
            get
            {
                lock (_controlModeLock)
                    return _controlmode;
            }
            set
            {
                // Check, commit, broadcast and event all run under _controlModeLock, so setters
                // from the two receive paths apply one at a time, and a repeated value returns
                // early with no broadcast.
                lock (_controlModeLock)
                {
                    if (_controlmode == value) return;

                    _controlmode = value;
                    Logger?.Info("Changing Mode to " + value);

                    // Broadcast from inside the lock (uses the value we just committed)
                    if (tcpServer != null)
                        tcpServer.BroadcastMessage(
                            "<HEARTBEAT_TX#MODE_UPDATE=" + _status +
                            "#DNS=" + System.Net.Dns.GetHostName() +
                            "#BINDADDRESS=" + _address?.ToString() +
                            "#BINDPORT=" + _bindport +
                            "#CONTROL_MODE=" + value + ">\n");

                    // Raised only on an actual change, after the broadcast to accepted clients.
                    ControlModeChanged?.Invoke(this, new ControlModeChangedEventArgs(value));
                }
            }
        }


        /// <summary>
        /// Copies the flag into whichever channels exist now; Start copies it again into newly
        /// built channels.
        /// </summary>
        public bool LoggingEnabled
        {
            get => _loggingEnabled;
            set
            {
                _loggingEnabled = value;
                if (tcpClient != null) tcpClient.LoggingEnabled = value;
                if (tcpServer != null) tcpServer.LoggingEnabled = value;
            }
        }

        /// <summary>
        /// True runs Start, which rebuilds everything; false cancels the watcher, disposes the
        /// heartbeat timers and releases both channels.
        /// </summary>
        public bool Enabled
        {
            get => _enabled;
            set
            {
                _enabled = value;
                // _enabled is assigned first because Start returns at once unless Enabled is
                // already true; setting true again rebuilds both channels.
                if (value) Start(); else
                {
                    // Stop adapter watcher
                    try { _adapterCts?.Cancel(); } catch { }
                    _adapterCts = null;

                    // Dispose timers you created ad hoc in ConnectedClient path
                    lock (dataTimers)
                    {
                        dataTimers.ForEach(t => t.Dispose());
                        dataTimers.Clear();
                    }

                    // Dispose client
                    if (tcpClient != null)
                    {
                        // Handlers come off before Disconnect, so the Disconnected status from
                        // this deliberate shutdown cannot promote a standby node to main.
                        tcpClient.DataReceived -= TcpClientRecieve;
                        tcpClient.ConnectionEnded -= TcpClient_ConnectionEnded;
                        tcpClient.ConnectionStatusChanged -= TcpClient_ConnectionStatusChanged;
                        tcpClient.ConnectionException -= TcpClient_ConnectionException;
                        try { tcpClient.Disconnect(); } catch { }
                        tcpClient.Dispose();
                        tcpClient = null;
                    }

                    // Dispose server
                    if (tcpServer != null)
                    {
                        try { tcpServer.Disconnect(); } catch { }
                        tcpServer.DataReceived -= TcpServerRecieve;
                        tcpServer.NewClientConnected -= ConnectedClient;
                        tcpServer = null;
                    }

                    IsRunning = false;
                }
            }
        }

        public int ConnectPort { get => _connectport; set { _connectport = value; if (tcpClient != null) tcpClient.Port = value; } }
        public int BindPort { get => _bindport; set { _bindport = value; if (tcpServer != null) tcpServer.Port = value; } }

        /// <summary>
        /// Setting the adapter hooks network changes once and restarts the watcher, which binds the
        /// server once the adapter has a usable address; while disabled the watcher loop exits at
        /// once.
        /// </summary>
        public string BindAdapter
        {
            get => adapterid;
            set
            {
                adapterid = value;
                EnsureNetworkHook();
                KickAdapterResolution();
            }
        }
        public ServerStatus PreferredState { get => _preferredState; set { _preferredState = value; } }

        /// <summary>
        /// Acts only once Enabled is true; the Enabled setter calls it, and each call discards and
        /// rebuilds both channels.
        /// </summary>
        public void Start()
        {
            if (!Enabled) return;

            // Tear down existing client
            if (tcpClient != null)
            {
                tcpClient.Dispose();
                tcpClient = null;
            }

            // Tear down existing server
            if (tcpServer != null)
            {
                try { tcpServer.Disconnect(); } catch { }
                tcpServer = null;
            }

            _address = TryGetUsableIPv4(adapterid) ?? _address; // the client's INIT_CONNECT tells the peer this address
            // Build & start client
            tcpClient = new TcpRxClientDataChannel
            {
                IPAddress = _connectaddress,
                Port = _connectport
            };
            tcpClient.DataReceived += TcpClientRecieve;
            tcpClient.ConnectionEnded += TcpClient_ConnectionEnded;
            tcpClient.ConnectionStatusChanged += TcpClient_ConnectionStatusChanged;
            tcpClient.ConnectionException += TcpClient_ConnectionException;
            tcpClient.LoggingEnabled = LoggingEnabled;
            // Connect starts dialing the peer; INIT_CONNECT goes out from
            // TcpClient_ConnectionStatusChanged once the channel reports Connected.
            tcpClient.Connect();

            // Build server

            tcpServer = new TcpRxServerDataChannel
            {
                Port = _bindport,
                BindAddress = _address
            };

            // The server is configured but not started here; the adapter watcher launched below
            // calls Connect once the bind address resolves.
            tcpServer.LoggingEnabled = LoggingEnabled;
            tcpServer.DataReceived += TcpServerRecieve;
            tcpServer.NewClientConnected += ConnectedClient;



            Logger?.Info("Starting Redundancy Engine");
            IsRunning = true;

            // If no Status assignment happens within Timeout seconds the node takes
            // PreferredState; any earlier assignment stops and disposes this timer.
            initialTimeout = new Timer(_timeout * 1000);
            initialTimeout.Elapsed += (object sender, ElapsedEventArgs e) =>
            {
                // Assigning Status here also broadcasts the role to accepted clients when in auto
                // mode.
                Status = _preferredState;
                initialTimeout?.Stop();
                initialTimeout?.Dispose();
                initialTimeout = null;
            };

            initialTimeout.Start();
            // The hook and watcher start last, after tcpServer exists, so the first watcher pass
            // can bind it.
            EnsureNetworkHook();
            KickAdapterResolution();
        }

        

        /// <summary>
        /// Example: " {A1B2-C3} " becomes "a1b2-c3"; null or whitespace input is returned
        /// unchanged.
        /// </summary>
        static string NormalizeAdapterId(string id)
        {
            if (string.IsNullOrWhiteSpace(id)) return id;
            var t = id.Trim();
            t = t.Trim('{', '}');     // strip curly braces
            return t.ToLowerInvariant();
        }

        /// <summary>
        /// Returns null when the id is blank, no adapter matches, the first matching adapter is not
        /// Up or is loopback, or it has no qualifying IPv4; only the first matching adapter is
        /// examined.
        /// </summary>
        private IPAddress TryGetUsableIPv4(string uniqueIdentifier)
        {
            if (string.IsNullOrWhiteSpace(uniqueIdentifier)) return null;

            string wanted = NormalizeAdapterId(uniqueIdentifier);

            foreach (var ni in NetworkInterface.GetAllNetworkInterfaces())
            {
                // Accept braces and no-braces both
                bool idMatch = string.Equals(ni.Id, wanted, StringComparison.OrdinalIgnoreCase) ||
                               string.Equals(NormalizeAdapterId(ni.Id), wanted, StringComparison.OrdinalIgnoreCase);

                if (!idMatch) continue;

                if (ni.OperationalStatus != OperationalStatus.Up) return null;
                if (ni.NetworkInterfaceType == NetworkInterfaceType.Loopback) return null;

                return ni.GetIPProperties().UnicastAddresses
                    .Where(a => a.Address.AddressFamily == AddressFamily.InterNetwork)
                    .Select(a => a.Address)
                    .FirstOrDefault(a => !IPAddress.IsLoopback(a) && !(a.GetAddressBytes()[0] == 169 && a.GetAddressBytes()[1] == 254)); // exclude APIPA
            }
            return null;
        }

        /// <summary>
        /// The handler is never removed, so every address change restarts the watcher for this
        /// instance; while Enabled is false each restart exits at once.
        /// </summary>
        private void EnsureNetworkHook()
        {
            if (_networkHooked) return;
            NetworkChange.NetworkAddressChanged += (_, __) =>
            {
                if (LoggingEnabled) Logger?.Info($"[RedundancyEngine] Network change detected; checking adapter {adapterid}");
                KickAdapterResolution();
            };
            _networkHooked = true;
        }

        /// <summary>Called after adapterid changes or on net change. Ensures server is listening on current IP.</summary>
        private void KickAdapterResolution()
        {
            // cancel any in-flight watcher
            try { _adapterCts?.Cancel(); } catch { }
            // The new source belongs to this run; a later call, Enabled=false or Dispose cancels
            // it.
            _adapterCts = new System.Threading.CancellationTokenSource();
            var token = _adapterCts.Token;

            _ = Task.Run(async () =>
            {
                var delay = _minBackoff;
                // Runs until the server is listening on the resolved address, the token is
                // cancelled or Enabled turns false; with no resolvable adapter it keeps retrying
                // at the 30 s cap.
                while (!token.IsCancellationRequested && Enabled)
                {
                    var ip = TryGetUsableIPv4(adapterid);
                    if (ip != null)
                    {
                        // An address change stops the old listener, so the IsConnected check below
                        // finds it stopped and binds the new address.
                        if (!_address.Equals(ip))
                        {
                            _address = ip;
                            Logger?.Info($"[RedundancyEngine] Bind adapter resolved to {_address}");
                            tcpServer?.Disconnect(); // listens again below, on the new address
                        }
                        // Errors from setting BindAddress or calling Connect are logged, and the
                        // loop tries again after the delay.
                        if (tcpServer != null)
                        {
                            try
                            {
                                tcpServer.BindAddress = _address;
                                if (!tcpServer.IsConnected)
                                {
                                    tcpServer.Connect();
                                    Logger?.Info($"[RedundancyEngine] Server listening on {_address}:{_bindport}");
                                }
                            }
                            catch (SocketException sex)
                            {
                                // log once per attempt; backoff handles frequency
                                Logger?.Warn($"[RedundancyEngine] Failed to bind/listen on {_address}:{_bindport} ({sex.SocketErrorCode}); will retry", sex);
                            }
                            catch (Exception ex)
                            {
                                Logger?.Warn($"[RedundancyEngine] Unexpected error binding/listening on {_address}:{_bindport}; will retry", ex);
                            }
                        }

                        // success condition: server is listening on desired address
                        if (tcpServer != null && tcpServer.IsConnected) break;
                    }
                    else
                    {
                        Logger?.Warn($"[RedundancyEngine] Adapter {adapterid} not ready (Down/no IPv4); retrying in {delay.TotalSeconds:0}s");
                    }

                    // Cancellation ends Task.Delay with an exception that is swallowed; the loop
                    // condition then sees the token and exits.
                    try { await Task.Delay(delay, token); } catch { }
                    // exponential backoff, capped
                    var next = Math.Min(_maxBackoff.TotalSeconds, delay.TotalSeconds * 2);
                    delay = TimeSpan.FromSeconds(next);
                }
            }, token);
        }

        /// <summary>
        /// Logs only when LoggingEnabled is true and Logger is set; message, type and stack of the
        /// exception and one level of inner exception go out as a single Error entry.
        /// </summary>
        private void TcpClient_ConnectionException(object sender, Exception e)
        {
            if (!LoggingEnabled || Logger == null)
                return;

            // Build a rich, formatted message with class + inner exceptions
            var sb = new StringBuilder();
            sb.AppendLine("TCP_CLIENT_EXCEPTION occurred:");
            sb.AppendLine("Message   : " + e.Message);
            sb.AppendLine("Type      : " + e.GetType().FullName);
            sb.AppendLine("StackTrace: " + e.StackTrace);

            if (e.InnerException != null)
            {
                sb.AppendLine("Inner Exception:");
                sb.AppendLine("  Message   : " + e.InnerException.Message);
                sb.AppendLine("  Type      : " + e.InnerException.GetType().FullName);
                sb.AppendLine("  StackTrace: " + e.InnerException.StackTrace);
            }

            if (sender != null)
            {
                sb.AppendLine("Sender    : " + sender.GetType().FullName);
            }

            Logger.Error(sb.ToString());
        }



        /// <summary>
        /// Mirrors each outbound connection state into AltServerConnectionStatus and
        /// ConnectedChanged; Connected also sends the handshake, and Disconnected may promote this
        /// node.
        /// </summary>
        private void TcpClient_ConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            //when connected send a heartbeat to other server
            switch (e.Status)
            {
                case ConnectionStatus.Connected:
                    var _sender = sender as TcpRxClientDataChannel;
                    // INIT_CONNECT carries PreferredState rather than the current Status, so the
                    // peer weighs roles against what this node wants to be.
                    byte[] data = Encoding.UTF8.GetBytes(
                        "<INIT_CONNECT#MODE=" + PreferredState +
                        "#DNS=" + System.Net.Dns.GetHostName() +
                        "#BINDADDRESS=" + _address?.ToString() +
                        "#BINDPORT=" + _bindport +
                        "#CONTROL_MODE=" + this.ControlMode +
                        ">\n");
                    _sender.Send(data, 0, data.Length);
                   
                    AltServerConnectionStatus = ConnectionStatus.Connected;
                    ConnectedChanged?.Invoke(this, new ConnectionStatusChangedEventArgs(ConnectionStatus.Connected));
                    break;

                case ConnectionStatus.Disposed:
                    AltServerConnectionStatus = ConnectionStatus.Disposed;
                    ConnectedChanged?.Invoke(this, new ConnectionStatusChangedEventArgs(ConnectionStatus.Disposed));
                    break;
                case ConnectionStatus.Connecting:
                    AltServerConnectionStatus = ConnectionStatus.Connecting;
                    ConnectedChanged?.Invoke(this, new ConnectionStatusChangedEventArgs(ConnectionStatus.Connecting));
                    break;


                case ConnectionStatus.Disconnected:
                    // Losing the link to the peer's server while standby in auto makes this node
                    // main; a main node or a manual node keeps its role.
                    if (Status == ServerStatus.standby && ControlMode == ControlMode.auto)
                    {
                        this.Status = ServerStatus.main;
                        if (LoggingEnabled)
                        {
                            Logger?.Info("[RedundancyEngine] - Client has Disconnected - Setting to Main");
                        }

                    }
                    else
                    {
                        if (Status == ServerStatus.main && LoggingEnabled)
                        {
                            Logger?.Info("[RedundancyEngine] - Client has Disconnected - Already Main");
                        }

                    }
                    AltServerConnectionStatus = ConnectionStatus.Disconnected;
                    ConnectedChanged?.Invoke(this, new ConnectionStatusChangedEventArgs(ConnectionStatus.Disconnected));
                    break;
            }

        }
        /// <summary>
        /// Only logs; endpoint details come from a raw TcpClient sender or from the channel's Id
        /// and RemoteEndpoint.
        /// </summary>
        private void TcpClient_ConnectionEnded(object sender, EventArgs e)
        {
            if (!LoggingEnabled || Logger == null)
                return;

            var sb = new StringBuilder();
            sb.AppendLine("TCP_CLIENT_ENDED");
            sb.AppendLine($"Time: {DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}");

            if (sender != null)
            {
                sb.AppendLine("Sender: " + sender.GetType().FullName);

                if (sender is System.Net.Sockets.TcpClient tcp && tcp.Client.RemoteEndPoint is System.Net.EndPoint ep)
                {
                    sb.AppendLine($"Remote Endpoint: {ep}");
                }
                else if (sender is TcpRxClientDataChannel rx)
                {
                    sb.AppendLine($"ConnectionId: {rx.Id}");
                    sb.AppendLine($"RemoteAddress: {rx.RemoteEndpoint}");
                }
            }

            Logger.Info(sb.ToString());
        }

        // One read may carry several messages: each line is then handled on its own.
        private static bool SplitMessages(object sender, DataReceivedEventArgs e, Action<object, DataReceivedEventArgs> handle)
        {
            // Returns false for zero or one non-empty line, and the caller parses the buffer
            // itself; "<A>\n<B>\n" yields two lines, each passed to handle again, where it finds
            // one line and is parsed normally.
            var lines = Encoding.UTF8.GetString(e.Data, 0, e.Length).Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            if (lines.Length < 2) return false;
            foreach (var line in lines)
            {
                // The "\n" is restored because the parsers compare the last field against values
                // such as "auto\n".
                var data = Encoding.UTF8.GetBytes(line + "\n");
                handle(sender, new DataReceivedEventArgs { Data = data, Length = data.Length, IP = e.IP, Port = e.Port });
            }
            return true;
        }

        /// <summary>
        /// Handles messages arriving on the outbound client from the peer's server; replies go back
        /// through that same client channel.
        /// </summary>
        private void TcpClientRecieve(object sender, DataReceivedEventArgs e)
        {   
            if (SplitMessages(sender, e, TcpClientRecieve)) return;
           
            string msg = System.Text.Encoding.UTF8.GetString(e.Data, 0, e.Length);
            // <HEARTBEAT_TX#MODE_UPDATE=alt#DNS=alt#BINDPORT=10000>
            if (msg.Contains("<") & msg.Contains(">"))
            {
                var _sender = sender as TcpRxClientDataChannel; //client recieves heartbeat signiture

                // Splitting gives [0] message type, [1] MODE_UPDATE= or MODE=, [2] DNS=, [3]
                // BINDADDRESS=, [4] BINDPORT=, [5] CONTROL_MODE= with the trailing "\n" still
                // attached; fewer than six parts is dropped.
                string[] splitmessage = msg.Replace("<", "").Replace(">", "").Split('#');
                if (splitmessage.Length < 6)
                    return;
                // Each heartbeat is answered with HEARTBEAT_ACK carrying this node's state; an ACK
                // matches no branch, which ends that exchange.
                if (splitmessage[0] == "HEARTBEAT_TX")
                {
                    byte[] data = System.Text.Encoding.UTF8.GetBytes(
                   "<HEARTBEAT_ACK#" +
                   "MODE_UPDATE=" + _status + "#" +
                   "DNS=" + System.Net.Dns.GetHostName() + "#" +
                   "BINDADDRESS=" + _address?.ToString() + "#" +
                   "BINDPORT=" + _bindport + "#" +
                   "CONTROL_MODE=" + this.ControlMode +
                   ">\n"
                   );
                    _sender.Send(data, 0, data.Length);

                    // Contains tolerates the trailing newline; enum names print lowercase, and
                    // "forcedmain" also contains "main", so it is handled as main here.
                    if (splitmessage[1].Replace("MODE_UPDATE=", "").Contains(ServerStatus.main.ToString()) &&
                        splitmessage[5].Replace("CONTROL_MODE=", "").Contains(ControlMode.auto.ToString()))
                    {

                        if (Status == ServerStatus.main && ControlMode == ControlMode.auto && LosesTie(splitmessage))
                        { 
                            Status = ServerStatus.standby;
                        }
                    }
                    else if (splitmessage[1].Replace("MODE_UPDATE=", "").Contains(ServerStatus.standby.ToString()) &&
                        splitmessage[5].Replace("CONTROL_MODE=", "").Contains(ControlMode.auto.ToString()))
                    {
                        // Both standby in auto: the lower-address node becomes main, so with two
                        // distinct addresses only one of them promotes.
                        if (Status == ServerStatus.standby && ControlMode == ControlMode.auto && LosesTie(splitmessage))
                        {
                            Status = ServerStatus.main;
                        }
                    }

                    // A standby node copies the peer's control mode and a main node keeps its own;
                    // the setter ignores an unchanged value, so repeated heartbeats do not
                    // rebroadcast.
                    if (splitmessage[5].Replace("CONTROL_MODE=", "").Contains(ControlMode.auto.ToString()))
                    {
                        if (Status == ServerStatus.standby)
                        {
                            this.ControlMode = ControlMode.auto;
                        }

                    }
                    if (splitmessage[5].Replace("CONTROL_MODE=", "").Contains(ControlMode.manual.ToString()))
                    {
                        if (Status == ServerStatus.standby)
                        {
                            this.ControlMode = ControlMode.manual;
                        }

                    }
                }
                else if (splitmessage[0] == "INIT_CONNECT")
                {
                    // Exact comparison with "auto\n" relies on CONTROL_MODE being the last field
                    // before the newline.
                    if (splitmessage[1].Replace("MODE=", "") == "main" && splitmessage[5].Replace("CONTROL_MODE=", "") == "auto\n")
                    {
                        // If this node also prefers main the addresses decide: the winner
                        // reasserts with a heartbeat, the loser goes standby; otherwise this node
                        // only answers with a heartbeat.
                        if (PreferredState == ServerStatus.main)
                        {
                            // An unparseable BINDADDRESS ends handling with no reply and no role
                            // change.
                            if (!IPAddress.TryParse(splitmessage[3].Replace("BINDADDRESS=", ""), out IPAddress remoteAddress))
                                return;
                            if (AmIWinningAddress(remoteAddress, this._address))
                            {
                                byte[] data = System.Text.Encoding.UTF8.GetBytes(
                                "<HEARTBEAT_TX#" +
                                "MODE_UPDATE=" + _status + "#" +
                                "DNS=" + System.Net.Dns.GetHostName() + "#" +
                                "BINDADDRESS=" + _address?.ToString() + "#" +
                                "BINDPORT=" + _bindport + "#" +
                                "CONTROL_MODE=" + this.ControlMode +
                                ">\n"
                                );
                                _sender.Send(data, 0, data.Length);
                            }
                            else
                            {
                                Status = ServerStatus.standby;
                            }
                        }
                        else
                        {
                            byte[] data = System.Text.Encoding.UTF8.GetBytes(
                                "<HEARTBEAT_TX#" +
                                "MODE_UPDATE=" + _status + "#" +
                                "DNS=" + System.Net.Dns.GetHostName() + "#" +
                                "BINDADDRESS=" + _address?.ToString() + "#" +
                                "BINDPORT=" + _bindport + "#" +
                                "CONTROL_MODE=" + this.ControlMode +
                                ">\n"
                                );
                            _sender.Send(data, 0, data.Length);
                        }
                    }
                    else if (splitmessage[1].Replace("MODE=", "") == "standby" && splitmessage[5].Replace("CONTROL_MODE=", "") == "auto\n")
                    {
                        // Both prefer standby: the winner answers with a heartbeat and the loser
                        // becomes main; if this node prefers another role it becomes main.
                        if (PreferredState == ServerStatus.standby)
                        {
                            if (!IPAddress.TryParse(splitmessage[3].Replace("BINDADDRESS=", ""), out IPAddress remoteAddress))
                                return;
                            if (AmIWinningAddress(remoteAddress, this._address))
                            {
                                byte[] data = System.Text.Encoding.UTF8.GetBytes(
                              "<HEARTBEAT_TX#" +
                              "MODE_UPDATE=" + _status + "#" +
                              "DNS=" + System.Net.Dns.GetHostName() + "#" +
                              "BINDADDRESS=" + _address?.ToString() + "#" +
                              "BINDPORT=" + _bindport + "#" +
                              "CONTROL_MODE=" + this.ControlMode +
                              ">\n"
                              );
                                _sender.Send(data, 0, data.Length);
                            }
                            else
                            {
                                Status = ServerStatus.main;
                            }
                        }
                        else
                        {
                            Status = ServerStatus.main;
                        }
                    }
                }



            }
        }
        static long ToInt(string addr) =>
     (uint)IPAddress.NetworkToHostOrder(
         (int)IPAddress.Parse(addr).Address);


        public bool AmIWinningAddress(IPAddress remote, IPAddress me)
        {
            return me.Address > remote.Address;                   // higher last-octet wins
        }

        // A heartbeat from a peer in the same state: only the loser changes, as INIT_CONNECT decides.
        private bool LosesTie(string[] splitmessage) =>
            IPAddress.TryParse(splitmessage[3].Replace("BINDADDRESS=", ""), out IPAddress remoteAddress) && !AmIWinningAddress(remoteAddress, _address);


        /// <summary>
        /// The lock covers only the write; event, timer cancel and broadcast run outside it. Unlike
        /// ControlMode there is no same-value check, so every assignment raises StatusChanged and,
        /// in auto, broadcasts.
        /// </summary>
        public ServerStatus Status
        {
            get { lock (_statusLock) return _status; }
            set
            {
                lock (_statusLock)
                    _status = value;

                StatusChanged?.Invoke(this, new RedundancyStatusChangedEventArgs(value));
                // Any role decision, including one taken from a peer message, cancels the pending
                // fallback to PreferredState.
                if (initialTimeout != null)
                {
                    initialTimeout.Stop();
                    initialTimeout.Dispose();
                    initialTimeout = null;
                }


                Logger?.Info("[RedundancyEngine] - Updating Redundancy Status " + _status);

                if (this.ControlMode == ControlMode.auto)
                {

                    // Only peers connected to this server hear the broadcast; the peer's server
                    // learns the new role from the ACK to its next heartbeat.
                    if (tcpServer != null)
                    {
                        tcpServer.BroadcastMessage("<HEARTBEAT_TX#MODE_UPDATE=" + _status + "#DNS=" + System.Net.Dns.GetHostName() + "#BINDADDRESS=" + _address?.ToString() + "#BINDPORT=" + _bindport + "#CONTROL_MODE=" + this.ControlMode + ">\n");
                    }
                }
                else
                {
                    Logger?.Info("[RedundancyEngine] - Control Not in Auto - No Command Sent to Alt Server");
                }

            }
        }

        /// <summary>
        /// Handles messages from peers that dialed this node's listener; replies go to the accepted
        /// client whose Port equals the data's source port.
        /// </summary>
        private void TcpServerRecieve(object sender, object e)
        {
            var serverSender = sender as TcpRxServerDataChannel;
            var readmessage = e as DataReceivedEventArgs;
            if (SplitMessages(sender, readmessage, TcpServerRecieve)) return;
            //Find correct client to respond to
            TcpRxClientDataChannel client = serverSender.clients.ToList().Find(x => x.Port == readmessage.Port);

            string msg = System.Text.Encoding.UTF8.GetString(readmessage.Data, 0, readmessage.Length);
            // <HEARTBEAT_TX#MODE_UPDATE=alt#DNS=alt#BINDPORT=10000>


            string[] splitmessage = msg.Replace("<", "").Replace(">", "").Split('#');
            if (splitmessage.Length < 6)
                return;

            if (splitmessage[0] == "HEARTBEAT_TX")
            {
                byte[] data = System.Text.Encoding.UTF8.GetBytes(
               "<HEARTBEAT_ACK#" +
               "MODE_UPDATE=" + _status + "#" +
               "DNS=" + System.Net.Dns.GetHostName() + "#" +
               "BINDADDRESS=" + _address?.ToString() + "#" +
               "BINDPORT=" + _bindport + "#" +
               "CONTROL_MODE=" + this.ControlMode +
               ">\n"
               );
                client.Send(data, 0, data.Length);

                // The last field must be exactly "auto\n"; a main node that loses the address
                // compare steps down here whatever its own control mode.
                if (splitmessage[1].Replace("MODE_UPDATE=", "") == "main" && splitmessage[5].Replace("CONTROL_MODE=", "") == "auto\n")
                {
                    if (Status == ServerStatus.main && LosesTie(splitmessage))
                    {
                        Status = ServerStatus.standby;
                    }
                }
                else
                if (splitmessage[1].Replace("MODE_UPDATE=", "") == "standby" && splitmessage[5].Replace("CONTROL_MODE=", "") == "auto\n")
                {

                    // A standby peer in auto makes a standby node that loses the compare become
                    // main.
                    if (Status == ServerStatus.standby && LosesTie(splitmessage))
                    {
                        Status = ServerStatus.main;
                    }
                }

                // As on the client side, only a standby node adopts the peer's control mode;
                // manual is tested first.
                if (splitmessage[5].Replace("CONTROL_MODE=", "").Contains(ControlMode.manual.ToString()))
                {

                    if (Status == ServerStatus.standby)
                    {
                        this.ControlMode = ControlMode.manual;
                    }
                }
                else if (splitmessage[5].Replace("CONTROL_MODE=", "").Contains(ControlMode.auto.ToString()))
                {
                    if (Status == ServerStatus.standby)
                    {

                        this.ControlMode = ControlMode.auto;
                    }
                }
            }

            else if (splitmessage[0] == "INIT_CONNECT")
            {
                // INIT
                if (splitmessage[1].Replace("MODE=", "") == "main" && splitmessage[5].Replace("CONTROL_MODE=", "") == "auto\n")
                {

                    // Peer prefers main in auto: if this node prefers main too, the address
                    // compare decides and the winner replies with a heartbeat; otherwise this node
                    // goes standby without replying.
                    if (PreferredState == ServerStatus.main)
                    {
                        // briefly pick up heartbeat and see if the other address is higher
                        if (!IPAddress.TryParse(splitmessage[3].Replace("BINDADDRESS=", ""), out IPAddress remoteAddress))
                            return;
                        if (AmIWinningAddress(remoteAddress, this._address) == false)
                        {
                            Status = ServerStatus.standby;
                        }
                        else
                        {
                            byte[] data = System.Text.Encoding.UTF8.GetBytes(
                            "<HEARTBEAT_TX#" +
                            "MODE_UPDATE=" + _status + "#" +
                            "DNS=" + System.Net.Dns.GetHostName() + "#" +
                            "BINDADDRESS=" + _address?.ToString() + "#" +
                            "BINDPORT=" + _bindport + "#" +
                            "CONTROL_MODE=" + this.ControlMode +
                            ">\n"
                            );
                            client.Send(data, 0, data.Length);
                        }
                    }

                    else
                    {
                        Status = ServerStatus.standby;
                    }

                }
                else if (splitmessage[1].Replace("MODE=", "") == "standby" && splitmessage[5].Replace("CONTROL_MODE=", "") == "auto\n")
                {
                    // Peer prefers standby in auto: if this node does too, the winner replies with
                    // a heartbeat and the loser becomes main; otherwise this node becomes main.
                    if (PreferredState == ServerStatus.standby)
                    {

                        if (!IPAddress.TryParse(splitmessage[3].Replace("BINDADDRESS=", ""), out IPAddress remoteAddress))
                            return;
                        if (AmIWinningAddress(remoteAddress, this._address))
                        {
                            byte[] data = System.Text.Encoding.UTF8.GetBytes(
                          "<HEARTBEAT_TX#" +
                          "MODE_UPDATE=" + _status + "#" +
                          "DNS=" + System.Net.Dns.GetHostName() + "#" +
                          "BINDADDRESS=" + _address?.ToString() + "#" +
                          "BINDPORT=" + _bindport + "#" +
                          "CONTROL_MODE=" + this.ControlMode +
                          ">\n"
                          );
                            client.Send(data, 0, data.Length);
                        }
                        else
                        {
                            Status = ServerStatus.main;
                        }
                    }

                    else
                    {
                        Status = ServerStatus.main;
                    }
                }
            }
        }

        /// <summary>
        /// Runs for each connection the server accepts: sends a heartbeat at once, then repeats it
        /// on a private timer.
        /// </summary>
        private void ConnectedClient(object sender, object e)
        {
            TcpRxClientDataChannel client = e as TcpRxClientDataChannel;
            client.Send("<HEARTBEAT_TX#MODE_UPDATE=" + _status + "#DNS=" + System.Net.Dns.GetHostName() + "#BINDADDRESS=" + _address?.ToString() +
                "#BINDPORT=" + _bindport + "#CONTROL_MODE=" + this.ControlMode + ">\n");

            System.Timers.Timer myTimer = new System.Timers.Timer();
            var rnd = new System.Random();
            // Random.Next excludes the upper bound, so each client's interval is fixed somewhere
            // from 4000 to 7999 ms.
            myTimer.Interval = rnd.Next(4000, 8000);
            myTimer.Enabled = true;
            myTimer.Start();

            Logger?.Info("[RedundancyEngine] - Connected Client " + client.IPAddress?.ToString() + " Port:" + client.Port);
            // Registered so Enabled=false and Dispose can dispose it.
            lock (dataTimers) dataTimers.Add(myTimer);

            myTimer.Elapsed += (object sender1, ElapsedEventArgs e1) =>
            {
                // Each tick checks IsConnected; the first tick after the client drops disposes the
                // timer and removes it from dataTimers.
                if (client.IsConnected)
                {
                    if (LoggingEnabled)
                    {
                        Logger?.Info("Send Client Heartbeat\r\n");
                    }

                    client.Send("<HEARTBEAT_TX#MODE_UPDATE=" + _status + "#DNS=" + System.Net.Dns.GetHostName() + "#BINDADDRESS=" + _address?.ToString() +
                        "#BINDPORT=" + _bindport + "#CONTROL_MODE=" + this.ControlMode + ">\n");

                }
                else
                {
                    // an accepted client does not come back: its timer ends with it
                    myTimer.Dispose();
                    lock (dataTimers) dataTimers.Remove(myTimer);
                }

            };
        }






        /// <summary>
        /// Cancels the watcher, disposes the initial and heartbeat timers, disconnects the server
        /// and disposes the client; the channels' event handlers stay attached.
        /// </summary>
        public void Dispose()
        {
            try { _adapterCts?.Cancel(); } catch { }
            _adapterCts = null;

            _enabled = false; // stops the adapter watcher; the network-change hook stays (on Mono, removing it keeps address changes from engines hooked later)
            initialTimeout?.Dispose();
            initialTimeout = null;
            lock (dataTimers)
            {
                dataTimers.ForEach(t => t.Dispose());
                dataTimers.Clear();
            }

            try { tcpServer?.Disconnect(); } catch { }
            tcpClient?.Dispose();
        }

    }



    /// <summary>
    /// counter rises by one every 5000 ms from construction on a timer thread; 12 seconds after
    /// creation it holds 2.
    /// </summary>
    public class clientExtended
    {
        public TcpRxClientDataChannel client;
        public DateTime DateTime_time;
        public int counter;
        public System.Timers.Timer incrementtimer;

        public clientExtended()
        {
            incrementtimer = new System.Timers.Timer();
            incrementtimer.Interval = 5000;
            incrementtimer.Enabled = true;
            incrementtimer.Start();
            incrementtimer.Elapsed += (object sender, ElapsedEventArgs e) =>
            {
                counter++;

            };
        }

    }



    //CUSTOM EVENT RETURN
    public class RedundancyStatusChangedEventArgs : EventArgs
    {
        /// <summary>
        /// The value given to the Status setter, the role the node has just taken.
        /// </summary>
        public ServerStatus Status { get; private set; }
        public RedundancyStatusChangedEventArgs(ServerStatus status)
        {
            Status = status;
        }



    }
}
