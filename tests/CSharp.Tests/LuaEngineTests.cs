/*
 * Drives the Lua engine through its public calls. Each test adds Lua functions with Add, starts
 * them directly or by sending data in through a loopback UDP or TCP channel or a packager, and
 * reads what Lua passed to Log from the logs queue that the constructor wires to LuaDebugMessage.
 * xUnit creates a fresh, enabled Engine for each test and disposes it through Dispose. The tests
 * cover the shapes of received-data callbacks, metadata sent to a packager, sends to channels,
 * persistent variables, script management, e-mail events, rule functions, the retry executor and a
 * time-stamp helper.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using LuaEngine;
using RaldaLiaPrototypes;
using RetryPattern;
using Xunit;

public class LuaEngineTests : IDisposable
{
    /// <summary>
    /// Upper bound for every wait on a queue, so a missing event fails the test rather than hanging
    /// it.
    /// </summary>
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);
    const AvailableCallbacks None = AvailableCallbacks.None;
    readonly Engine engine = new Engine();
    readonly BlockingCollection<string> logs = new BlockingCollection<string>();

    // The packager the engine's caller hands in: records each call as "key=value[,key=value]".
    class TestPackager : IPackager
    {
        /// <summary>
        /// One string per call. The table form is sorted by key, so { b = 2, a = 'x' } always
        /// records as "a=x,b=2".
        /// </summary>
        public readonly BlockingCollection<string> Got = new BlockingCollection<string>();
        /// <summary>
        /// The scripts reach this packager with id 1; id 9 matches no packager.
        /// </summary>
        public int Id => 1;
        public string Name => "test";
        public bool InternallyTriggered => false;
        public bool Enabled => true;
        public void SetMetadata(Dictionary<string, string> metadata) =>
            Got.Add(string.Join(",", metadata.OrderBy(m => m.Key).Select(m => m.Key + "=" + m.Value)));
        public void SetMetadata(string key, string value) => Got.Add(key + "=" + value);
        /// <summary>
        /// The packager reads nothing back, and the remaining members do nothing.
        /// </summary>
        public string GetMetadata(string key) => null;
        public void Rename(string name) { }
        public void Play() { }
        public void Stop() { }
    }

    public LuaEngineTests()
    {
        // The logger is static on Engine and is set before any engine work.
        Engine.Logger = log4net.LogManager.GetLogger(typeof(LuaEngineTests));
        // Scripts run only while EngineEnabled is true; the rule test shows that a disabled engine
        // leaves its result untouched.
        engine.EngineEnabled = true;
        engine.LuaDebugMessage += (s, m) => logs.Add(m?.ToString());
    }

    public void Dispose() => engine.Dispose();

    /// <summary>
    /// Wraps the body in function name(a, b, c, d), so the body can use up to four arguments. The
    /// default receiver of -1 lets a callback script take data from any channel, as the datagram
    /// test shows.
    /// </summary>
    ScriptState Add(string name, AvailableCallbacks callback, string body, int receiver = -1, bool enabled = true)
    {
        var script = new ScriptState { FunctionName = name, Callback = callback, DataReceiverId = receiver, Enabled = enabled,
            Script = $"function {name}(a, b, c, d) {body} end" };
        engine.AddScript(script);
        return script;
    }

    /// <summary>
    /// Takes one Lua log line, failing if none arrives within Wait.
    /// </summary>
    string Next()
    {
        Assert.True(logs.TryTake(out var line, Wait), "no log line from Lua");
        return line;
    }

    // Log lines from Lua up to and including the first that starts with prefix.
    List<string> LogsUntil(string prefix)
    {
        // Collects log lines in order until one matches. On timeout it throws with every line
        // seen, so a failure shows what Lua actually logged.
        var seen = new List<string>();
        while (logs.TryTake(out var line, Wait))
        {
            seen.Add(line);
            if (line.StartsWith(prefix)) return seen;
        }
        throw new TimeoutException("no log line starting with " + prefix + " in: " + string.Join(" | ", seen));
    }

    /// <summary>
    /// Finds a free UDP port, registers the channel with the engine and only then connects it, so
    /// every datagram passes through the engine's scripts.
    /// </summary>
    UdpRxDataChannel Udp()
    {
        int port;
        using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            port = ((IPEndPoint)probe.Client.LocalEndPoint).Port;
        var rx = new UdpRxDataChannel { Name = "udp", Port = port };
        engine.AddReceiver(rx);
        rx.Connect();
        return rx;
    }

    static void SendUdp(int port, string text)
    {
        // A fresh socket for each datagram; the text is sent as UTF-8.
        using (var udp = new UdpClient())
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            udp.Send(bytes, bytes.Length, "127.0.0.1", port);
        }
    }

    [Fact]
    public void J8_DatagramReachesEveryCallbackShapeDespiteAFailingScript()
    {
        // The engine also raises one live-log entry for each received payload.
        var live = new BlockingCollection<LiveLogEventArgs>();
        engine.DataReceivedLogEvent += (s, e) => live.Add(e);
        var rx = Udp();
        // This script throws a Lua error; the assertions show its exception is logged first and
        // the other scripts still run.
        Add("broken", AvailableCallbacks.DataReceivedBytes, "error('boom')");
        // c is a byte table indexed from 0 and d is the payload length: the first byte of the JSON
        // text, '{', logs as 123, and the 27-character payload gives d = 27.
        Add("bytes", AvailableCallbacks.DataReceivedBytes, "Log('bytes ' .. b .. ' ' .. c[0] .. ' ' .. d)", rx.Id);
        // c is the decoded JSON; c.list[1] logs 2, so JSON arrays are indexed from 0. Log(c)
        // writes the whole table as JSON text.
        Add("json", AvailableCallbacks.DataReceivedJson, "Log('json ' .. c.name .. ' ' .. c.list[1]) Log(c)");
        Add("utf8", AvailableCallbacks.DataReceivedUtf8, "Log('utf8 ' .. c)");
        Add("none", None, "Log('none ' .. d)");
        // Bound to another channel's id, so it never runs for this datagram.
        Add("other", AvailableCallbacks.DataReceivedUtf8, "Log('other channel')", rx.Id + 1);
        Add("off", AvailableCallbacks.DataReceivedUtf8, "Log('disabled')", enabled: false);
        // The payload holds one space, so c[1] is the text before it and c[2] the text after it;
        // this table starts at 1.
        Add("space", AvailableCallbacks.DataReceivedSpaceDelimit, "Log('space ' .. c[1] .. '|' .. c[2])");
        const string json = "{\"name\":\"n1\", \"list\":[1,2]}";

        SendUdp(rx.Port, json);

        var seen = LogsUntil("space ");
        Assert.StartsWith("Exception occured while executing script broken", seen[0]);
        var shapes = new[] { "bytes ", "json ", "utf8 ", "none ", "space ", "other", "disabled" };
        // Checks both the order of the callback shapes and that neither the other-channel nor the
        // disabled script logged anything.
        Assert.Equal(new[] { "bytes 1 123 27", "json n1 2", "utf8 " + json, "none 27", "space {\"name\":\"n1\",|\"list\":[1,2]}" },
            seen.Where(l => shapes.Any(l.StartsWith)));
        Assert.Contains(seen, l => l.Contains("\"name\": \"n1\""));
        Assert.True(live.TryTake(out var entry, Wait));
        Assert.Equal((json, rx.Id, "udp"), (entry.DataReceivedString, entry.DataChannelId, entry.DataChannelName));
        Assert.StartsWith("127.0.0.1:", entry.Source);
    }

    [Fact]
    public void XmlIsSplitOnDeclarationsAndEmptyPayloadsSkipJsonAndXml()
    {
        var rx = Udp();
        Add("xml", AvailableCallbacks.DataReceivedXml, "Log('xml ' .. c.a.b)");
        Add("json", AvailableCallbacks.DataReceivedJson, "Log('json')");
        Add("utf8", AvailableCallbacks.DataReceivedUtf8, "Log('utf8 [' .. c .. ']')");

        // Two XML documents, each with its own declaration, and a stray "<?bad" in between: both
        // documents reach the xml script, and the logged exception for that script quotes "<?bad".
        SendUdp(rx.Port, "<?xml version=\"1.0\"?><a><b>1</b></a>\r\n<?bad<?xml version=\"1.0\"?><a><b>2</b></a>");
        var seen = LogsUntil("utf8 ");
        Assert.Equal(new[] { "xml 1", "xml 2" }, seen.Where(l => l.StartsWith("xml ")));
        Assert.Contains(seen, l => l.StartsWith("Exception occured while executing script xml") && l.Contains("<?bad"));

        // An empty datagram runs only the UTF-8 script, with an empty string; nothing is logged by
        // the json or xml scripts before it.
        SendUdp(rx.Port, "");
        Assert.Equal(new[] { "utf8 []" }, LogsUntil("utf8 "));
    }

    [Fact]
    public void J9_MetadataNowDelayedReplacedAndCancelled()
    {
        var packager = new TestPackager();
        engine.AddPackager(packager);
        // Two delayed sets share the identifier 'same', so the later one replaces the earlier;
        // 'gone' is cancelled before it fires. Expected delivery: the immediate calls first, then
        // each pending delayed call in order of its delay: t=late at 200, then k=kept at 300.
        Add("meta", None, @"
            SetMetadata(1, 'now', '1')
            SetMetadataTable(1, { a = 'x', b = 2 })
            SetMetadataWithDelay(1, 'k', 'replaced', 100, 'same')
            SetMetadataWithDelay(1, 'k', 'kept', 300, 'same')
            SetMetadataWithDelay(1, 'k', 'cancelled', 100, 'gone')
            CancelSetMetadataWithDelay('gone')
            SetMetadataTableWithDelay(1, { t = 'late' }, 200)");

        Assert.True(engine.RunScript("meta"));

        // Stops at k=kept, or when no call arrives within Wait.
        var got = new List<string>();
        while (!got.Contains("k=kept") && packager.Got.TryTake(out var call, Wait)) got.Add(call);
        Assert.Equal(new[] { "now=1", "a=x,b=2", "t=late", "k=kept" }, got);

        // A delayed table waits for the script that is using the Lua state.
        Add("busy", None, @"
            SetMetadataTableWithDelay(1, { t = 'timer' }, 10)
            local t = os.clock() while os.clock() - t < 0.5 do end
            SetMetadata(1, 'script', 'done')");
        // The busy loop keeps the Lua state occupied for about half a second of CPU time, so the
        // table due after 10 arrives only after the script's own last call.
        Assert.True(engine.RunScript("busy"));
        got.Clear();
        while (!got.Contains("t=timer") && packager.Got.TryTake(out var call, Wait)) got.Add(call);
        Assert.Equal(new[] { "script=done", "t=timer" }, got);
    }

    [Fact]
    public void UnknownPackagerChannelOrIdentifierChangesNothing()
    {
        var packager = new TestPackager();
        engine.AddPackager(packager);
        var rx = Udp();
        // An unknown packager id, SetMetadata with a fourth argument, cancelling an identifier
        // that has no timer, and sends to an unknown and to a UDP channel. Because 'done' is
        // logged next, none of these stops the script with an error.
        Add("stray", None, $@"
            SetMetadata(9, 'k', 'v')
            SetMetadataTable(9, {{ k = 'v' }})
            SetMetadata(1, 'k', 'v', 'no-timer')
            CancelSetMetadataWithDelay('no-timer')
            Send(99, 'x')
            Send({rx.Id}, 'x')
            Log('done')");

        Assert.True(engine.RunScript("stray"));

        Assert.Equal("done", Next());
        // No call reached the packager at all, not even the one with packager id 1.
        Assert.Equal(0, packager.Got.Count);
    }

    [Fact]
    public void J10_SendFromLuaReachesTheChannel()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var client = new TcpRxClientDataChannel { Name = "tcp", IPAddress = IPAddress.Loopback, Port = ((IPEndPoint)listener.LocalEndpoint).Port };
        var connected = new BlockingCollection<ConnectionStatus>();
        // Only Connected is queued, so the script is run after the link is up.
        client.ConnectionStatusChanged += (s, e) => { if (e.Status == ConnectionStatus.Connected) connected.Add(e.Status); };
        engine.AddReceiver(client);
        client.Connect();
        using (var peer = listener.AcceptTcpClient())
        {
            Assert.True(connected.TryTake(out _, Wait));
            Add("send", None, $"Send({client.Id}, 'hello')");

            Assert.True(engine.RunScript("send"));

            // TCP may deliver the five bytes across several reads, so the loop keeps reading until
            // all five have arrived.
            var buffer = new byte[5];
            peer.GetStream().ReadTimeout = 10000;
            int n = 0;
            while (n < 5) n += peer.GetStream().Read(buffer, n, 5 - n);
            Assert.Equal("hello", Encoding.ASCII.GetString(buffer));
        }
        client.Dispose();
        listener.Stop();
    }

    [Fact]
    public void J11_PersistentVariablesLoadCreateUpdateDeleteAndList()
    {
        var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
        // A database file in a fresh temporary folder, so no values carry over between runs.
        engine.databaseFilePath = Path.Combine(dir, "vars.db");
        // Expected values: loading a new name with no default gives "", loading with default 5
        // gives "5", and the update makes the last load give "6". Updating 'fresh' creates it, and
        // the delete removes 'empty', leaving count and fresh.
        Add("vars", None, @"
            Log(LoadOrCreatePersistantVariable('empty'))
            Log(LoadOrCreatePersistantVariable('count', 5))
            UpdatePersistantVariable('count', '6')
            UpdatePersistantVariable('fresh', 'new')
            DeletePersistantVariable('empty')
            Log(LoadOrCreatePersistantVariable('count'))");

        Assert.True(engine.RunScript("vars"));

        Assert.Equal(new[] { "", "5", "6" }, new[] { Next(), Next(), Next() });
        Assert.Equal(new[] { "count=6", "fresh=new" }, engine.GetAllCurrentVariables().Select(v => v.Name + "=" + v.Value).OrderBy(v => v));
        Directory.Delete(dir, true);
    }

    [Fact]
    public void J12_ScriptsAddedRunRemovedStartedAndStopped()
    {
        // RunStartUpScript calls OnStart and RunShutdown calls onstop. setup defines no function;
        // loading it sets the global utils table.
        Add("OnStart", None, "Log('started')");
        Add("onstop", None, "Log('stopped')");
        var job = Add("job", None, "Log('job ' .. a)");
        engine.AddScript(new ScriptState { FunctionName = "setup", Script = "utils = { inner = { x = 1 }, name = 'u' }" });
        // Ids are given in the order the scripts were added, starting at 1.
        Assert.Equal(new[] { 1, 2, 3, 4 }, engine.GetScripts().Select(s => s.Id));
        // A second script with an existing function name is rejected, and so is one with an
        // existing Id.
        Assert.Throws<ArgumentException>(() => Add("job", None, ""));
        Assert.Throws<ArgumentException>(() => engine.AddScript(new ScriptState { Id = 1, FunctionName = "other", Script = "" }));

        engine.RunStartUpScript();
        // The name is matched regardless of case: "JOB" runs job.
        Assert.True(engine.RunScript("JOB", "arg"));
        Assert.Equal(new[] { "started", "job arg" }, new[] { Next(), Next() });
        // A double dot in the path separates nested table names; Lua's integer comes back as a
        // long.
        Assert.Equal(1L, engine.GetLuaTableContents("utils..inner")["x"]);
        Assert.Contains("\"name\": \"u\"", engine.GetLuaGlobals());

        engine.RemoveScript(job.Id);
        // Once the script is removed, RunScript returns false and calling the job global yields no
        // values.
        Assert.False(engine.RunScript("job"));
        Assert.Empty(engine.GetFunction("job").Call());
        engine.RunShutdown();
        Assert.Equal("stopped", Next());
        // The failed run logged nothing, and no lines are left over.
        Assert.Equal(0, logs.Count);
    }

    [Fact]
    public void J13_LogAndEmailFromLua()
    {
        var mails = new BlockingCollection<EmailEventArgs>();
        engine.EmailEvent += (s, e) => mails.Add(e);
        Add("notify", None, "Log('note') Email('subject', 'body', 'ops@example.com')");

        Assert.True(engine.RunScript("notify"));

        Assert.Equal("note", Next());
        Assert.True(mails.TryTake(out var mail, Wait));
        // Each Email call raises EmailEvent with the subject, the body and the recipient.
        Assert.Equal(("subject", "body", "ops@example.com"), (mail.Subject, mail.MessageBody, mail.ToAddess));
    }

    [Fact]
    public void J15_RuleFunctionResultFillsLuaResult()
    {
        // rule receives the data and the channel id, so passing 7 makes it return "id7".
        engine.AddScript(new ScriptState { FunctionName = "rule", Script = "function rule(data, id) return 'id' .. id end function count() return 42 end" });
        var display = new List<string>();
        var callback = "SET x={luaResult}";
        // The function's result replaces {luaResult} in the callback text and is also appended to
        // display.
        engine.ProcessRuleLuaFunction("rule", new byte[0], 7, null, ref display, ref callback);
        Assert.Equal("SET x=id7", callback);
        callback = "{luaResult}";
        // A numeric result is turned into text, so 42 becomes "42".
        engine.ProcessRuleLuaFunction("count", new byte[0], 7, null, ref display, ref callback);
        Assert.Equal("42", callback);
        Assert.Equal(new[] { "id7", "42" }, display);
        engine.AddScript(new ScriptState { FunctionName = "empty", Script = "function empty() end function null() return nil end" });
        callback = "{luaResult}";
        // Functions that return nothing or nil, and names with no function at all, leave both the
        // callback text and display unchanged.
        foreach (var name in new[] { "empty", "null", "missing" })
            engine.ProcessRuleLuaFunction(name, new byte[0], 7, null, ref display, ref callback);
        Assert.Equal("{luaResult}", callback);
        Assert.Equal(2, display.Count);

        // With the engine disabled the rule is not run, and the placeholder stays.
        engine.EngineEnabled = false;
        callback = "{luaResult}";
        engine.ProcessRuleLuaFunction("rule", new byte[0], 7, null, ref display, ref callback);
        Assert.Equal("{luaResult}", callback);
    }

    [Fact]
    public void J20_RetryExecutorRetriesUpToItsCountWithItsInterval()
    {
        // Three attempts in all, with a 50 ms pause between them.
        var executor = new RetryExecutor(new RetryStrategy(3, TimeSpan.FromMilliseconds(50)));
        int calls = 0;
        // The action fails once and then succeeds, so it is called twice and no exception escapes.
        executor.Retry(() => { if (++calls < 2) throw new InvalidOperationException(); });
        Assert.Equal(2, calls);

        calls = 0;
        var watch = Stopwatch.StartNew();
        // An action that always fails is called three times, and its exception is rethrown after
        // the last attempt.
        Assert.Throws<InvalidOperationException>(() => executor.Retry(() => { calls++; throw new InvalidOperationException(); }));
        Assert.Equal(3, calls);
        // Three attempts mean two pauses of 50 ms, so at least 100 ms have passed.
        Assert.True(watch.ElapsedMilliseconds >= 100);
    }

    [Fact]
    public void J21_ConvertSecondsToTimeStampFromLua()
    {
        // 3725 s is 1 h 2 min 5 s, giving "01:02:05". With 'mm:ss', 59.9 s gives "00:59": the
        // fraction is dropped, not rounded up.
        Add("stamp", None, "Log(ExposeMethodAttribute.ConvertSecondsToTimeStamp(3725)) Log(ExposeMethodAttribute.ConvertSecondsToTimeStamp(59.9, 'mm:ss'))");
        Assert.True(engine.RunScript("stamp"));
        Assert.Equal(new[] { "01:02:05", "00:59" }, new[] { Next(), Next() });
    }
}
