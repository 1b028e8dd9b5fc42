using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Core;
using LuaEngine;
using MivoTec;
using Xunit;
using static Await;

// The redundancy engine's jobs J1-J6 with real engines on the adapters va (10.77.0.1) and vb
// (10.77.0.2) of the network namespace that tests/run makes; run elsewhere they find no adapter.
public class MivoTecTests
{
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);
    const string A = "10.77.0.1", B = "10.77.0.2";

    // The engine's log lines, awaited where the engine raises no event (listening, retrying).
    class Lines : AppenderSkeleton
    {
        public readonly BlockingCollection<string> All = new BlockingCollection<string>();
        protected override void Append(LoggingEvent e) => All.Add(e.RenderedMessage);
    }

    readonly Lines log = new Lines();

    public MivoTecTests()
    {
        var repository = LogManager.CreateRepository(Guid.NewGuid().ToString());
        BasicConfigurator.Configure(repository, log);
        MivoTecServer.Logger = LogManager.GetLogger(repository.Name, "MivoTec");
    }

    void AwaitLog(string part)
    {
        while (!Next(log.All).Contains(part)) { }
    }

    // One engine and what it raised.
    sealed class Node : IDisposable
    {
        public readonly MivoTecServer Server;
        public readonly BlockingCollection<ServerStatus> Statuses = new BlockingCollection<ServerStatus>();
        public readonly BlockingCollection<ConnectionStatus> Links = new BlockingCollection<ConnectionStatus>();
        public readonly BlockingCollection<ControlMode> Modes = new BlockingCollection<ControlMode>();

        public Node(string adapter, int port, string peer, int peerPort, ServerStatus preferred)
        {
            Server = new MivoTecServer { BindPort = port, ConnectAddress = IPAddress.Parse(peer), ConnectPort = peerPort,
                PreferredState = preferred, ControlMode = ControlMode.auto, Timeout = 1 };
            Server.StatusChanged += (s, e) => Statuses.Add(e.Status);
            Server.ConnectedChanged += (s, e) => Links.Add(e.Status);
            Server.ControlModeChanged += (s, e) => Modes.Add(e.Mode);
            Server.BindAdapter = adapter;
            Server.Enabled = true;
        }

        public void Dispose()
        {
            Server.Enabled = false;
            Server.Dispose();
        }
    }

    // Both prefer main; a listens, and its first dial has failed, before b dials it, so b's
    // INIT_CONNECT settles the tie at once (a failed dial after it would make the standby main).
    (Node a, Node b) TiedPair(int port)
    {
        var a = new Node("va", port, B, port, ServerStatus.main);
        AwaitLog("listening on " + A + ":" + port);
        Assert.Equal((ConnectionStatus.Connecting, ConnectionStatus.Disconnected), (Next(a.Links), Next(a.Links)));
        var b = new Node("vb", port, A, port, ServerStatus.main);
        return (a, b);
    }

    // b prefers main and listens before a, preferring standby, dials it: b is main at once, a
    // standby after its Timeout, and a's client link to b carries b's broadcasts.
    (Node a, Node b) Pair(int port)
    {
        var b = new Node("vb", port, A, port, ServerStatus.main);
        AwaitLog("listening on " + B + ":" + port);
        var a = new Node("va", port, B, port, ServerStatus.standby);
        Assert.Equal(ServerStatus.main, Next(b.Statuses));
        Assert.Equal(ServerStatus.standby, Next(a.Statuses));
        return (a, b);
    }

    static void AssertRefused(string address, int port)
    {
        Assert.Throws<SocketException>(() => new TcpClient().Connect(IPAddress.Parse(address), port));
    }

    [Fact]
    public void J1_TiedPairSettlesOneMainOnTheHigherAddress_InEitherStartOrder()
    {
        // Then neither turns (INIT_CONNECT may set a's standby once more).
        void AssertSettled(Node a, Node b)
        {
            Thread.Sleep(3000);
            Assert.DoesNotContain(ServerStatus.main, a.Statuses);
            Assert.DoesNotContain(ServerStatus.standby, b.Statuses);
            Assert.Equal((ServerStatus.standby, ServerStatus.main), (a.Server.Status, b.Server.Status));
        }
        var (lower, higher) = TiedPair(17110);
        using (lower) using (higher)
        {
            Assert.Equal(ServerStatus.standby, Next(lower.Statuses));
            Assert.Equal(ServerStatus.main, Next(higher.Statuses));
            AssertSettled(lower, higher);
        }
        // Higher first: a is main when its Timeout ends, until b's next dial brings b's INIT_CONNECT.
        using (var b = new Node("vb", 17112, A, 17112, ServerStatus.main))
        {
            AwaitLog("listening on " + B + ":17112");
            Assert.Equal((ConnectionStatus.Connecting, ConnectionStatus.Disconnected), (Next(b.Links), Next(b.Links)));
            using (var a = new Node("va", 17112, B, 17112, ServerStatus.main))
            {
                Assert.Equal(ServerStatus.main, Next(b.Statuses));
                NextWhere(a.Statuses, s => s == ServerStatus.standby);
                AssertSettled(a, b);
            }
        }
    }

    [Fact]
    public void J2_StoppingTheMainMakesTheStandbyMain()
    {
        var (a, b) = Pair(17120);
        using (a) using (b)
        {
            b.Server.Dispose();
            Assert.Equal(ServerStatus.main, Next(a.Statuses));
        }
    }

    // Stopped by Enabled = false and by Dispose, on two pairs at once so their links come up
    // together: each standby's link to its main comes up on its next dial, 5 s after the first.
    [Fact]
    public void J2_StoppingTheStandbyLeavesTheMainAlone()
    {
        var pairs = new[] { TiedPair(17130), TiedPair(17131) };
        try
        {
            foreach (var (a, b) in pairs)
            {
                Assert.Equal((ServerStatus.standby, ServerStatus.main), (Next(a.Statuses), Next(b.Statuses)));
                Assert.Equal((ConnectionStatus.Connecting, ConnectionStatus.Connected), (Next(b.Links), Next(b.Links)));
                Assert.Equal((ConnectionStatus.Connecting, ConnectionStatus.Connected), (Next(a.Links), Next(a.Links)));
            }
            pairs[0].a.Server.Enabled = false;
            pairs[1].a.Server.Dispose();
            foreach (var (a, b) in pairs)
            {
                // The main's link to the stopped standby ends after anything the standby sent it.
                Assert.Equal(ConnectionStatus.Disconnected, Next(b.Links));
                Assert.Equal(0, b.Statuses.Count);
                Assert.Equal(ServerStatus.main, b.Server.Status);
            }
        }
        finally
        {
            foreach (var (a, b) in pairs) { a.Dispose(); b.Dispose(); }
        }
    }

    [Fact]
    public void J3_ControlModeChangeReachesTheStandby()
    {
        var (a, b) = Pair(17140);
        using (a) using (b)
        {
            b.Server.ControlMode = ControlMode.manual;
            Assert.Equal(ControlMode.manual, Next(b.Modes));
            Assert.Equal(ControlMode.manual, Next(a.Modes));
            Assert.Equal(ControlMode.manual, a.Server.ControlMode);
        }
    }

    [Fact]
    public void J4_StatusSetRaisesStatusChangedAndTellsThePeer()
    {
        var (a, b) = Pair(17150);
        using (a) using (b)
        {
            b.Server.Status = ServerStatus.standby;
            Assert.Equal(ServerStatus.standby, Next(b.Statuses));
            Assert.Equal(ServerStatus.main, Next(a.Statuses));
        }
    }

    [Fact]
    public void J5_BindAdapterListensOnItsAddressFollowsANewOneAndRetriesAMissingOne()
    {
        using (new Node("va", 17160, B, 17169, ServerStatus.main))
        using (new Node("nosuch0", 17161, B, 17169, ServerStatus.main))
        {
            AwaitLog("listening on " + A + ":17160");
            using (var peer = new TcpClient(A, 17160))
            {
                peer.GetStream().ReadTimeout = 10000;
                Assert.Contains("#BINDADDRESS=" + A + "#", new StreamReader(peer.GetStream()).ReadLine());
            }
            AssertRefused(B, 17160);

            // The adapter gets a new address: the engine listens there instead.
            void Ip(string args) => Process.Start("ip", args).WaitForExit();
            Ip("addr del " + A + "/24 dev va"); Ip("addr add 10.77.0.3/24 dev va");
            try
            {
                AwaitLog("listening on 10.77.0.3:17160");
                new TcpClient("10.77.0.3", 17160).Close();
            }
            finally { Ip("addr del 10.77.0.3/24 dev va"); Ip("addr add " + A + "/24 dev va"); }

            AwaitLog("Adapter nosuch0 not ready (Down/no IPv4); retrying in 2s");
            foreach (var address in new[] { "127.0.0.1", A, B })
                AssertRefused(address, 17161);
        }
    }

    [Fact]
    public void J6_WithNoPeerTheStatusBecomesPreferredAfterTimeout()
    {
        var clock = Stopwatch.StartNew();
        using (var node = new Node("va", 17170, B, 17179, ServerStatus.standby))
        {
            Assert.Equal(ServerStatus.standby, Next(node.Statuses));
            Assert.InRange(clock.Elapsed.TotalSeconds, 0.9, 5);
        }
    }
}
