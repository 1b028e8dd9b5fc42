/*
 * Exercises the engine's data channels against loopback sockets, a temporary folder and a timer
 * that each test opens itself. Event handlers push what each channel raises into
 * BlockingCollection queues, and the shared Await helpers take from them, so a missing event fails
 * the test after ten seconds instead of hanging it. The Axia test plays the node's side of the
 * socket by hand: it reads the channel's init lines, writes GPIO state lines back, and checks what
 * Lua's GPIO functions then return. The other tests take the TCP client, TCP server, UDP, timer
 * and file-watcher channels through connect, traffic and shutdown, checking each event they raise.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using LuaEngine;
using Xunit;
using static Await;

// The data channels' own jobs: GPIO from Lua through the Axia channel (J14) and each channel kind
// (J18), against sockets and files the tests open.
public class LuaEngineChannelTests
{
    /// <summary>
    /// Only used for the ended queue below; Next and NextWhere use the ten-second wait in Await.
    /// </summary>
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

    /// <summary>
    /// Binding port 0 lets the OS pick an unused port, which is read back and released, so the
    /// client test starts with nothing listening on it.
    /// </summary>
    static int FreeTcpPort()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }

    static StreamReader Reader(TcpClient peer)
    {
        // Without a timeout a ReadLine waiting for a line that never arrives would block the test
        // forever; with it the read throws after ten seconds.
        peer.GetStream().ReadTimeout = 10000;
        return new StreamReader(peer.GetStream(), Encoding.ASCII);
    }

    static void Write(TcpClient peer, string text)
    {
        // Writes the text as ASCII and adds no line ending, so callers put in the "\r\n" the other
        // side needs to split lines.
        var bytes = Encoding.ASCII.GetBytes(text);
        peer.GetStream().Write(bytes, 0, bytes.Length);
    }

    [Fact]
    public void J14_GpioFromLuaIsAnsweredFromTheAxiaNodesLines()
    {
        // Port 0 makes the OS choose; the channel is then pointed at the port the listener
        // actually got.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        // Three CRLF-terminated requests, which the test reads back as three separate lines once
        // the channel connects.
        var axia = new AxiaRxDataChannel { Name = "axia", IPAddress = IPAddress.Loopback, Port = ((IPEndPoint)listener.LocalEndpoint).Port,
            InitMsg = "GPI\r\nGPO\r\nCFG GPO\r\n" };
        var logs = new BlockingCollection<string>();
        using (var engine = new Engine())
        {
            engine.EngineEnabled = true;
            engine.LuaDebugMessage += (s, m) => logs.Add(m?.ToString());
            engine.AddReceiver(axia);
            // The engine rejects a further, default-built Axia channel with ArgumentException once
            // one is registered.
            Assert.Throws<ArgumentException>(() => engine.AddReceiver(new AxiaRxDataChannel()));
            // Bound by its callback kind, this runs on data from the Axia channel and logs the
            // channel id and the size of the list it is given.
            engine.AddScript(new ScriptState { FunctionName = "axia", Callback = AvailableCallbacks.AxiaDataReceived,
                Script = "function axia(id, list) Log('axia ' .. id .. ' ' .. list.Count) end" });
            // Receiver id 99 matches no channel here; the test calls this function directly
            // through RunScript.
            engine.AddScript(new ScriptState { FunctionName = "gpio", DataReceiverId = 99, Script =
                "function gpio(port) local i, o = GetGPI(port), GetGPO(port) " +
                "Log('gpio ' .. tostring(i[0]) .. ' ' .. tostring(i[4]) .. ' ' .. tostring(o[1]) .. ' ' .. GetCFGGPO(port)) end" });
            axia.Connect();
            using (var peer = listener.AcceptTcpClient())
            {
                var reader = Reader(peer);
                // On connect the channel sends InitMsg, and the three requests arrive in their
                // original order.
                Assert.Equal(new[] { "GPI", "GPO", "CFG GPO" }, new[] { reader.ReadLine(), reader.ReadLine(), reader.ReadLine() });

                // Five lines: GPI and GPO for port 1, a CFG GPO line with an extra NAME field, a
                // VER line and a stray word; the Axia callback reports a list of four.
                Write(peer, "GPI 1 lhhhh\r\nGPO 1 hlhhh\r\nCFG GPO 1 SRCA:\"239.192.0.7\" NAME:\"x\"\r\nVER LWRP:1.4\r\nnoise\r\n");
                Assert.Equal("axia " + axia.Id + " 4", NextWhere(logs, l => l.StartsWith("axia ")));
                engine.RunScript("gpio", 1);
                // Pins are indexed from 0, with 'l' read as false and 'h' as true: "lhhhh" gives
                // i[0] false and i[4] true, "hlhhh" gives o[1] false, and GetCFGGPO returns the
                // SRCA value without its quotes.
                Assert.Equal("gpio false true false 239.192.0.7", NextWhere(logs, l => l.StartsWith("gpio ")));
                // The subscription for port 1, built from that SRCA value, is flagged multicast.
                Assert.True(axia.GPOSubscriptions[1].isMulticast);

                // A pushed change replaces the port's state; an unknown port answers the defaults.
                Write(peer, "GPI 1 hhhhl\r\nCFG GPO 2 SRCA:\"10.0.0.5/3\"\r\n");
                // Waiting for the callback makes sure the pushed lines were handled before gpio
                // reads the state again.
                NextWhere(logs, l => l.StartsWith("axia "));
                engine.RunScript("gpio", 1);
                // "hhhhl" replaces port 1's inputs, so i[0] is now true and i[4] false; port 1's
                // GPO and SRCA are unchanged.
                Assert.Equal("gpio true false false 239.192.0.7", NextWhere(logs, l => l.StartsWith("gpio ")));
                // Port 2's SRCA, which carries a "/3" suffix, is not flagged multicast.
                Assert.False(axia.GPOSubscriptions[2].isMulticast);
                engine.RunScript("gpio", 9);
                // Port 9 was never reported: both pin reads give true and GetCFGGPO gives an empty
                // string, which leaves a trailing space in the log line.
                Assert.Equal("gpio true true true ", NextWhere(logs, l => l.StartsWith("gpio ")));
            }
        }
        axia.Dispose();
        listener.Stop();
    }

    [Fact]
    public void J18_TcpClientRetriesThenSendsInitAndKeepAliveAndReportsEachState()
    {
        // Nothing listens on this port yet, so the first dial is bound to fail.
        int port = FreeTcpPort();
        // After a failed dial the channel dials again every RetryInterval; once connected it sends
        // InitMsg once and then KeepAliveMsg every KeepAliveInterval.
        var client = new TcpRxClientDataChannel { IPAddress = IPAddress.Loopback, Port = port, RetryInterval = 100,
            InitMsg = "init\n", KeepAliveEnabled = true, KeepAliveMsg = "ka\n", KeepAliveInterval = 100 };
        var states = new BlockingCollection<ConnectionStatus>();
        var errors = new BlockingCollection<Exception>();
        var ended = new BlockingCollection<bool>();
        var received = new BlockingCollection<DataReceivedEventArgs>();
        client.ConnectionStatusChanged += (s, e) => states.Add(e.Status);
        client.ConnectionException += (s, e) => errors.Add(e);
        client.ConnectionEnded += (s, e) => ended.Add(true);
        client.DataReceived += (s, e) => received.Add(e);

        client.Enabled = true;
        // A failed attempt reports Connecting and then Disconnected, and raises the
        // SocketException through ConnectionException.
        Assert.Equal(new[] { ConnectionStatus.Connecting, ConnectionStatus.Disconnected }, new[] { Next(states), Next(states) });
        Assert.IsAssignableFrom<SocketException>(Next(errors));

        // Opening the listener on the same port lets a later retry succeed; NextWhere skips the
        // Connecting/Disconnected pairs left by earlier retries.
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        NextWhere(states, s => s == ConnectionStatus.Connected);
        using (var peer = listener.AcceptTcpClient())
        {
            var reader = Reader(peer);
            // The init line comes first, followed by at least two keep-alives.
            Assert.Equal(new[] { "init", "ka", "ka" }, new[] { reader.ReadLine(), reader.ReadLine(), reader.ReadLine() });
            Write(peer, "hi");
            var e = Next(received);
            // The event carries the raw bytes with a byte count, and the remote end's IP and port,
            // which here are the listener's.
            Assert.Equal(("hi", "127.0.0.1", port), (Encoding.ASCII.GetString(e.Data, 0, e.Length), e.IP, e.Port));
        }
        // The remote end closed: the link is reported ended and dialled again.
        Assert.True(ended.TryTake(out _, Wait));
        // After the peer closes, the first state other than Connected is Disconnected, followed by
        // a fresh dial to the same listener.
        Assert.Equal(ConnectionStatus.Disconnected, NextWhere(states, s => s != ConnectionStatus.Connected));
        NextWhere(states, s => s == ConnectionStatus.Connected);
        using (listener.AcceptTcpClient())
        {
            // Disabling closes the link and stops retrying; disposing releases the channel.
            client.Enabled = false;
            // Disabling gives exactly one Disconnected; disposing then gives Disposed, and no
            // state follows for 500 ms, so retries have stopped.
            Assert.Equal(ConnectionStatus.Disconnected, Next(states));
            Assert.False(client.IsConnected);
            client.Dispose();
            Assert.Equal(ConnectionStatus.Disposed, Next(states));
            Assert.True(client.IsDisposed);
            Assert.False(states.TryTake(out _, 500));
        }
        listener.Stop();
    }

    [Fact]
    public void J18_TcpServerAcceptsBroadcastsAndCountsItsClients()
    {
        // The server binds to a port that FreeTcpPort found unused.
        var server = new TcpRxServerDataChannel { BindAddress = IPAddress.Loopback, Port = FreeTcpPort() };
        var counts = new BlockingCollection<int>();
        var received = new BlockingCollection<(object sender, DataReceivedEventArgs e)>();
        server.ConnectedClientChanged += (s, e) => counts.Add(e.ConnectedClient);
        server.DataReceived += (s, e) => received.Add((s, e));
        server.Enabled = true;
        // The server counts as connected as soon as it listens, even with no clients.
        Assert.True(server.IsConnected);

        var a = new TcpClient("127.0.0.1", server.Port);
        // Each accept raises ConnectedClientChanged with the new total for this server.
        Assert.Equal(1, Next(counts));
        var b = new TcpClient("127.0.0.1", server.Port);
        Assert.Equal(2, Next(counts));
        // TotalConnectedClients is static, so it can include clients of other server channels; the
        // test checks only a lower bound.
        Assert.True(TcpRxServerDataChannel.TotalConnectedClients >= 2);

        Write(a, "from a");
        var got = Next(received);
        Assert.Same(server, got.sender);
        // The event's port is the sender's local port, and the server's client list holds an entry
        // with that port.
        Assert.Equal(((IPEndPoint)a.Client.LocalEndPoint).Port, got.e.Port);
        Assert.Contains(server.clients, c => c.Port == got.e.Port);

        // One BroadcastMessage call reaches every connected client.
        server.BroadcastMessage("all\n");
        Assert.Equal("all", Reader(a).ReadLine());
        Assert.Equal("all", Reader(b).ReadLine());

        a.Close();
        // Closing one client drops the count to 1. Disconnect drops it to 0, clears IsConnected
        // and closes b's socket, so b's next read sees end of stream.
        Assert.Equal(1, Next(counts));
        server.Disconnect();
        Assert.Equal(0, Next(counts));
        Assert.False(server.IsConnected);
        Assert.Null(Reader(b).ReadLine());
        b.Close();
    }

    [Fact]
    public void J18_UdpTimerAndFileWatcherRaiseTheirData()
    {
        int udpPort;
        // Same trick as FreeTcpPort: bind port 0, read the port, release it for the channel.
        using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            udpPort = ((IPEndPoint)probe.Client.LocalEndPoint).Port;
        var udp = new UdpRxDataChannel { Port = udpPort };
        var datagrams = new BlockingCollection<DataReceivedEventArgs>();
        udp.DataReceived += (s, e) => datagrams.Add(e);
        udp.Connect();
        using (var sender = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
        {
            // The receiver gets the two bytes as "hi", together with the sender's address and its
            // OS-chosen port.
            sender.Send(new byte[] { 0x68, 0x69 }, 2, "127.0.0.1", udp.Port);
            var e = Next(datagrams);
            Assert.Equal(("hi", "127.0.0.1", ((IPEndPoint)sender.Client.LocalEndPoint).Port), (Encoding.ASCII.GetString(e.Data, 0, e.Length), e.IP, e.Port));
        }
        udp.Disconnect();
        Assert.False(udp.IsConnected);

        // The event timer reaches a script with no callback through the engine.
        var timer = new LuaTimer { Name = "t", Time = DateTime.Now.AddSeconds(1).TimeOfDay, Enabled = true };
        var logs = new BlockingCollection<string>();
        using (var engine = new Engine())
        {
            engine.EngineEnabled = true;
            engine.LuaDebugMessage += (s, m) => logs.Add(m?.ToString());
            engine.AddReceiver(timer);
            // The receiver id ties tick to the timer, which has no callback kind of its own; the
            // timer runs it with the timer's id.
            engine.AddScript(new ScriptState { FunctionName = "tick", DataReceiverId = timer.Id, Script = "function tick(id) Log('tick ' .. id) end" });
            timer.Connect();
            Assert.Equal("tick " + timer.Id, Next(logs));
            timer.Disconnect();
            // RunScript takes the engine's lock, so the timer's call has ended before disposal.
            engine.RunScript("tick", "end");
            Assert.Equal("tick end", Next(logs));
        }

        // A uniquely named temporary folder, so the watcher sees only the files this test writes.
        var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        Directory.CreateDirectory(folder);
        var watcher = new FileWatcherDataChannel { FilePath = folder, Filter = "*.txt" };
        var changes = new BlockingCollection<string>();
        var statuses = new BlockingCollection<FileWatcherChangedEventArgs>();
        watcher.DataReceived += (s, e) => changes.Add(Encoding.UTF8.GetString(e.Data, 0, e.Length));
        watcher.FileWatcherStatusChanged += (s, e) => statuses.Add(e);
        watcher.isEnabled = true;
        // skip.log does not match "*.txt", so the first change raised is a.txt: DataReceived
        // carries its full path as UTF-8, and FileWatcherStatusChanged carries its name.
        File.WriteAllText(Path.Combine(folder, "skip.log"), "x");
        File.WriteAllText(Path.Combine(folder, "a.txt"), "x");
        Assert.Equal(Path.Combine(folder, "a.txt"), Next(changes));
        Assert.Equal("a.txt", Next(statuses).Status.Name);
        watcher.isEnabled = false;
        Directory.Delete(folder, true);
    }
}
