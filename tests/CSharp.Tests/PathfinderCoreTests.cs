/*
 * Each test reads results in the order they arrive by taking items from BlockingCollections with
 * Next and NextWhere. The collections are filled by the lines a PathfinderCoreServer on a loopback
 * port receives, by the login states and sync-group updates a PathfinderCoreDataChannel raises,
 * and by the events of a scheduler channel and a sync group. The parser test skips the socket and
 * hands raw bytes straight to the channel's ParseData. The sync-group test reads the status lines
 * a TcpRxClientDataChannel writes, through a loopback socket pair.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using LuaEngine;
using Xunit;
using static Await;

// The Pathfinder Core client (J16) against the stand-in in stubs/PathfinderCore, the scheduler
// channel (J17) and the sync-group model (J19), then the indi parsing they rest on.
public class PathfinderCoreTests
{
    /// <summary>
    /// Bounds the spin that waits for ErrorList's first item, so a missing error fails the assert
    /// instead of hanging.
    /// </summary>
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

    // The lines the stand-in receives, and a channel to it whose login states and updates are collected.
    static BlockingCollection<string> Lines(PathfinderCoreServer core)
    {
        var lines = new BlockingCollection<string>();
        // Every test subscribes before enabling its channel, so the first Login line is collected
        // too.
        core.Received += lines.Add;
        return lines;
    }

    static PathfinderCoreDataChannel Channel(PathfinderCoreServer core, BlockingCollection<PathfinderLoginStatus> status,
        BlockingCollection<UpdateSyncGroupEventArgs> updates = null)
    {
        // The server is built on port 0, so core.Port is read to reach the port it actually
        // listens on.
        var ch = new PathfinderCoreDataChannel { Name = "pf", IPAddress = IPAddress.Loopback, Port = core.Port, Username = "admin", Password = "pw" };
        ch.OnLoginStatusChanged += (s, e) => status.Add(e.NewLoginStatus);
        // Tests that pass no collection leave UpdateSyncGroups unsubscribed.
        if (updates != null) ch.UpdateSyncGroups += (s, e) => updates.Add(e);
        return ch;
    }

    [Fact]
    public void J16_LoginWaitsForTheFlag_QueuedCommandsFollow_SetsAndErrorsMatchTheirTxid()
    {
        using (var core = new PathfinderCoreServer(IPAddress.Loopback, 0))
        {
            // With the flag False, login stops at awaitingservicesloadedflag until the test sets
            // it True.
            core.Set("Devices#0", "AllServicesLoaded", "False");
            var lines = Lines(core);
            var status = new BlockingCollection<PathfinderLoginStatus>();
            var updates = new BlockingCollection<UpdateSyncGroupEventArgs>();
            var ch = Channel(core, status, updates);
            ch.Enabled = true;
            // Two subs and a set are issued right after enabling, before the login can have
            // finished.
            ch.SendSub("Routers#1.Destinations#1 Source");
            ch.SendSub("Routers#9 Source");
            ch.SendSet("Routers#1.Destinations#1 Source=7");

            // TXID=1 shows the login is the channel's first transaction.
            Assert.Equal("Login admin pw $TXID=1", Next(lines));
            Assert.Equal(PathfinderLoginStatus.awaitingservicesloadedflag, Next(status));
            Assert.Matches(@"^get Devices#0 AllServicesLoaded \$TXID=\d+$", NextWhere(lines, l => l.StartsWith("get Devices#0")));
            core.Set("Devices#0", "AllServicesLoaded", "True");
            Assert.Equal(PathfinderLoginStatus.successful, Next(status));
            // The queue follows the flag in order; the set sent before login was dropped.
            Assert.Matches(@"^sub Routers#1\.Destinations#1 Source \$TXID=\d+$", NextWhere(lines, l => l.StartsWith("sub")));
            // The line sent is kept so it can be matched against the error's Message below.
            string failed = NextWhere(lines, l => l.StartsWith("sub"));
            Assert.Matches(@"^sub Routers#9 Source \$TXID=\d+$", failed);
            // The channel's thread adds to ErrorList: its count may show before the item does.
            ErrorMessageData error = null;
            // SpinUntil yields false after Wait, which fails the assert.
            Assert.True(SpinWait.SpinUntil(() => (error = ch.ErrorList.FirstOrDefault()) != null, Wait));
            Assert.Equal(failed, error.Message);
            Assert.Equal("indi NONE Routers#9 Source", error.ErrorLine);

            // NextWhere below takes the first line starting with set and expects Source=7, so this
            // set with the undefined marker must not reach the server at all.
            ch.SendSet("Routers#1.Destinations#1 Source=<#UNDEFINED#>");
            // SendSyncSet adds $SETID=DM, and the update echoed back carries that setId.
            ch.SendSyncSet("Routers#1.Destinations#1 Source=7");
            Assert.Matches(@"^set Routers#1\.Destinations#1 Source=7 \$SETID=DM \$TXID=\d+$", NextWhere(lines, l => l.StartsWith("set")));
            var update = NextWhere(updates, u => u.path == "Routers#1.Destinations#1");
            Assert.Equal(new[] { "Source=7" }, update.value);
            Assert.Equal("DM", update.setId);

            ch.SendSet("Routers#1.Destinations#1 Address=10.0.0.5");
            // The readonly get's reply lists the whole destination, including the Name the server
            // already held, and is marked readonly with no setId.
            ch.SendReadOnlyGet("Routers#1.Destinations#1");
            update = NextWhere(updates, u => u.path == "Routers#1.Destinations#1");
            Assert.Equal(new[] { "Name=Studio A", "Source=7", "Address=10.0.0.5" }, update.value);
            Assert.True(update.txid_readonly);
            Assert.Null(update.setId);
            // The channel is disposed before the using block disposes the server.
            ch.Dispose();
        }
    }

    [Fact]
    public void J16_DelayAfterTheFlag_ReloginOnLoginNone_LostLinkResetsLogin()
    {
        using (var core = new PathfinderCoreServer(IPAddress.Loopback, 0))
        {
            var lines = Lines(core);
            var status = new BlockingCollection<PathfinderLoginStatus>();
            var updates = new BlockingCollection<UpdateSyncGroupEventArgs>();
            var ch = Channel(core, status, updates);
            // A delay of 1 adds servicesloadedflagdelaywaiting between the flag and successful.
            ch.AllServiceLoadedDelay = 1;
            ch.Enabled = true;
            var loggedIn = new[] { PathfinderLoginStatus.awaitingservicesloadedflag, PathfinderLoginStatus.servicesloadedflagdelaywaiting, PathfinderLoginStatus.successful };
            Assert.Equal(loggedIn, new[] { Next(status), Next(status), Next(status) });

            // The flag read again later is a plain update; login stays as it is.
            ch.SendGet("Devices#0");
            Assert.Contains("AllServicesLoaded=True", NextWhere(updates, u => u.path == "Devices#0").value);
            // A zero count means the flag read raised no login state.
            Assert.Equal(0, status.Count);

            core.LogoutAll();
            // The get after the logout draws the reply that drops the channel to none, and it then
            // logs in again through the same three states.
            ch.SendGet("MemorySlots#1");
            Assert.Equal(PathfinderLoginStatus.none, Next(status));
            Assert.Equal(loggedIn, new[] { Next(status), Next(status), Next(status) });
            // Nothing has been taken from lines in this test, so the LINQ count still sees both
            // Login lines.
            Assert.Equal(2, lines.Count(l => l.StartsWith("Login admin pw")));

            // The link lost during the delay: nothing completes the login afterwards.
            core.LogoutAll();
            ch.SendGet("MemorySlots#1");
            // This third login is caught mid-delay, before successful.
            Assert.Equal(new[] { PathfinderLoginStatus.none, loggedIn[0], loggedIn[1] }, new[] { Next(status), Next(status), Next(status) });
            // Disposing the server during the delay loses the link.
            core.Dispose();
            Assert.Equal(PathfinderLoginStatus.none, Next(status));
            // Waiting 1.5 s, longer than the 1 s delay, shows no late successful arrives.
            Assert.False(status.TryTake(out _, 1500));
            ch.Dispose();
        }
    }

    [Fact]
    public void J16_NoneSkipsTheFlag_AndStillReleasesTheQueueOnlyAfterLogin()
    {
        using (var core = new PathfinderCoreServer(IPAddress.Loopback, 0))
        {
            core.Set("Devices#0", "AllServicesLoaded", "False");
            var lines = Lines(core);
            var status = new BlockingCollection<PathfinderLoginStatus>();
            var ch = Channel(core, status);
            // Set before enabling: the status is still none, and login then skips the flag.
            ch.AllServicesLoaded = "none";
            Assert.Equal(PathfinderLoginStatus.none, ch.LoginStatus);
            ch.Enabled = true;
            ch.SendSub("MemorySlots#1");
            // successful is the first state raised, with no awaiting state before it.
            Assert.Equal(PathfinderLoginStatus.successful, Next(status));
            Assert.Matches(@"^sub MemorySlots#1 \$TXID=\d+$", NextWhere(lines, l => l.StartsWith("sub")));
            ch.Dispose();

            // Switched to none while waiting for the flag: login completes and the queue is sent.
            status = new BlockingCollection<PathfinderLoginStatus>();
            // A fresh channel to the same server, whose flag is still False.
            ch = Channel(core, status);
            ch.Enabled = true;
            ch.SendSub("Devices#0");
            Assert.Equal(PathfinderLoginStatus.awaitingservicesloadedflag, Next(status));
            // Switching to none while awaiting the flag completes the login.
            ch.AllServicesLoaded = "none";
            Assert.Equal(PathfinderLoginStatus.successful, Next(status));
            // The earlier sub was already taken, so NextWhere returns this channel's queued sub.
            Assert.Matches(@"^sub Devices#0 \$TXID=\d+$", NextWhere(lines, l => l.StartsWith("sub")));
            ch.Dispose();
        }
    }

    // Feeds received lines straight to the channel's parser.
    class Parser : PathfinderCoreDataChannel
    {
        public void Feed(string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            // The whole ASCII buffer is given from offset 0, as one socket read would be.
            ParseData(bytes, 0, bytes.Length);
        }
    }

    [Fact]
    public void IndiValues_QuotesBracketsEncapsulationAndTags()
    {
        var parser = new Parser();
        var updates = new BlockingCollection<UpdateSyncGroupEventArgs>();
        parser.UpdateSyncGroups += (s, e) => updates.Add(e);

        // The quoted comma stays inside Name, $TXID=9 leaves the update not readonly, $RESYNC
        // marks the second one readonly, and the bracketed list keeps its comma.
        parser.Feed("indi P#1 Name=\"Studio, A\",Src=3 $TXID=9\r\nindi P#1 List=[1.2, 3],Flag $RESYNC\r\n");
        var u = Next(updates);
        Assert.Equal(new[] { "Name=Studio, A", "Src=3" }, u.value);
        Assert.False(u.txid_readonly);
        u = Next(updates);
        // A bare name with no value comes out as Flag=.
        Assert.Equal(new[] { "List=[1.2, 3]", "Flag=" }, u.value);
        Assert.True(u.txid_readonly);

        // The encapsulation markers keep commas and spaces in the value, and $SETID on the second
        // line fills setId.
        parser.Feed("indi P#1 Text=%BeginEncap%a,b c%EndEncap%\r\nindi P#1 Text=%BeginEncap%x%EndEncap%,Src=4 $SETID=DM\r\n");
        Assert.Equal(new[] { "Text=a,b c" }, Next(updates).value);
        u = Next(updates);
        Assert.Equal(new[] { "Text=x", "Src=4" }, u.value);
        Assert.Equal("DM", u.setId);

        // A line split across two reads is parsed once whole.
        parser.Feed("indi P#1 Address=10.0.0.5,Ti");
        parser.Feed("me=12:00:00.250\r\n");
        Assert.Equal(new[] { "Address=10.0.0.5", "Time=12:00:00.250" }, Next(updates).value);
    }

    [Fact]
    public void J17_SchedulerFiresDataReceivedOnceEnabledAndConnected()
    {
        var ch = new SchedulerDataChannel("sched");
        var fired = new BlockingCollection<DataReceivedEventArgs>();
        ch.DataReceived += (s, e) => fired.Add(e);
        ch.Connect();
        // Connect before isEnabled raises nothing within 300 ms.
        Assert.False(fired.TryTake(out _, 300));
        ch.isEnabled = true;
        ch.Connect();
        // The first event carries an empty string as its Object.
        Assert.Equal(string.Empty, Next(fired).Object);
        // Each run raises it as the trigger fires and once the job ends; a third means the 5 s
        // trigger fired again.
        Next(fired);
        Next(fired);
        // Disconnect comes right after the second event.
        ch.Disconnect();
    }

    [Fact]
    public void J19_SyncGroupSettlesThenSyncs_StatusLinesReachSubscribers_InstancesTrackChanges()
    {
        // Sets the shared Engine.Logger only if no earlier test has set it.
        if (Engine.Logger == null) Engine.Logger = log4net.LogManager.GetLogger(typeof(PathfinderCoreTests));
        // Port 0 lets the OS choose; the chosen port is read back from LocalEndpoint to connect
        // the peer.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        using (var peer = new TcpClient())
        {
            peer.Connect(IPAddress.Loopback, ((IPEndPoint)listener.LocalEndpoint).Port);
            // The accepted server side becomes the subscriber, and whatever it sends is read from
            // peer.
            var subscriber = new TcpRxClientDataChannel(listener.AcceptTcpClient());
            subscriber.Connect();
            // ReadTimeout makes a missing status line fail ReadLine instead of blocking the test.
            peer.GetStream().ReadTimeout = 10000;
            var reader = new StreamReader(peer.GetStream(), Encoding.ASCII);

            // With a one-second settle time, Syncing is still false right after enabling, and the
            // event only comes later.
            var group = new PathfinderSyncGroup { Name = "News", SettleTimeSecs = 1 };
            group.SubscribedConnections.Add(subscriber);
            var syncing = new BlockingCollection<bool>();
            group.SyncingStatusChanged += (s, e) => syncing.Add(e.NewStatus);
            group.Enabled = true;
            Assert.Equal("STATUS SYNCGROUP.News ENABLED=TRUE", reader.ReadLine());
            Assert.False(group.Syncing);
            Assert.True(Next(syncing));
            Assert.Equal("STATUS SYNCGROUP.News SYNCON=TRUE", reader.ReadLine());
            group.InSync = true;
            // The repeated InSync = true writes no second line, since the next line read is
            // SYNCON=FALSE.
            group.InSync = true;
            Assert.Equal("STATUS SYNCGROUP.News INSYNC=TRUE", reader.ReadLine());
            group.Enabled = false;
            // Disabling sends SYNCON=FALSE before ENABLED=FALSE.
            Assert.Equal("STATUS SYNCGROUP.News SYNCON=FALSE", reader.ReadLine());
            Assert.Equal("STATUS SYNCGROUP.News ENABLED=FALSE", reader.ReadLine());
            subscriber.Dispose();
        }
        listener.Stop();

        var prop = new PathfinderSyncGroupProperty { PropertyPath = "Routers#1.Destinations#1", PropertyValues = "Source" };
        int changes = 0;
        prop.GroupPropertyUpdated += (s, e) => changes++;
        var instance = new PathfinderSyncGroupPropertyInstance("");
        prop.AddInstance(1, instance);
        instance.ResetPropertyValue();
        // Both calls with 3, whichever flag is passed, leave the count at zero.
        instance.CheckFirstSet("3", true);
        instance.CheckFirstSet("3", false);
        Assert.Equal(0, changes);
        Assert.Equal("3", instance.PropertyValue);
        // Only the differing value 4 raises GroupPropertyUpdated, once.
        instance.CheckFirstSet("4", false);
        Assert.Equal(1, changes);
    }
}
