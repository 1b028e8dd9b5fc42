using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using LuaEngine;
using RaldaLiaPrototypes;

// Receives UDP datagrams on the port given on the command line. A Lua script logs each one and
// sets its text as the "title" metadata of a packager, which prints what it gets. Ctrl+C stops it.
class Program
{
    // The packager the engine's caller hands in; this one only prints the metadata.
    class PrintingPackager : IPackager
    {
        public int Id => 1;
        public string Name => "printer";
        public bool InternallyTriggered => false;
        public bool Enabled => true;
        public void SetMetadata(Dictionary<string, string> metadata) =>
            Console.WriteLine("metadata: " + string.Join(", ", metadata.Select(m => m.Key + "=" + m.Value)));
        public void SetMetadata(string key, string value) => Console.WriteLine("metadata: " + key + "=" + value);
        public string GetMetadata(string key) => null;
        public void Rename(string name) { }
        public void Play() { }
        public void Stop() { }
    }

    const string Script = @"
function ondatagram(metadata, channel, text)
  text = text:gsub('%s+$', '')
  Log('received on channel ' .. channel .. ': ' .. text)
  SetMetadata(1, 'title', text)
end";

    static int Main(string[] args)
    {
        if (args.Length < 1 || !int.TryParse(args[0], out int port))
        {
            Console.WriteLine("usage: LuaEngineExample.exe <udp port>");
            return 1;
        }
        Engine.Logger = log4net.LogManager.GetLogger("LuaEngineExample");
        using (var engine = new Engine())
        {
            engine.LuaDebugMessage += (sender, message) => Console.WriteLine("lua: " + message);
            engine.AddPackager(new PrintingPackager());
            var udp = new UdpRxDataChannel { Name = "udp", Port = port };
            engine.AddReceiver(udp);
            engine.AddScript(new ScriptState { FunctionName = "ondatagram", Script = Script, Callback = AvailableCallbacks.DataReceivedUtf8, DataReceiverId = udp.Id });
            engine.EngineEnabled = true;
            udp.Connect();
            Console.WriteLine("listening on UDP port " + port + "; Ctrl+C stops");
            var stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (sender, e) => { e.Cancel = true; stop.Set(); };
            stop.WaitOne();
        }
        return 0;
    }
}
