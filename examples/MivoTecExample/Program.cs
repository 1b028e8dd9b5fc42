using System;
using System.Net;
using System.Threading;
using MivoTec;

// Runs one redundancy engine from the command line: it listens on the adapter's IPv4 at the bind
// port and connects to the peer's address and port. Prints each status, peer-connection and
// control-mode change; Ctrl+C stops it.
class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 4)
        {
            Console.WriteLine("usage: MivoTecExample.exe <bind adapter> <bind port> <peer address> <peer port> [main|standby] [auto|manual] [timeout s]");
            return 1;
        }
        var server = new MivoTecServer
        {
            BindPort = int.Parse(args[1]),
            ConnectAddress = IPAddress.Parse(args[2]),
            ConnectPort = int.Parse(args[3]),
            PreferredState = args.Length > 4 ? (ServerStatus)Enum.Parse(typeof(ServerStatus), args[4]) : ServerStatus.main,
            ControlMode = args.Length > 5 ? (ControlMode)Enum.Parse(typeof(ControlMode), args[5]) : ControlMode.auto,
            Timeout = args.Length > 6 ? int.Parse(args[6]) : 5
        };
        server.StatusChanged += (s, e) => Console.WriteLine("status: " + e.Status);
        server.ConnectedChanged += (s, e) => Console.WriteLine("peer connection: " + e.Status);
        server.ControlModeChanged += (s, e) => Console.WriteLine("control mode: " + e.Mode);
        server.BindAdapter = args[0];
        server.Enabled = true;
        Console.WriteLine("running on " + args[0] + ":" + args[1] + ", peer " + args[2] + ":" + args[3] + "; Ctrl+C stops");
        var stop = new ManualResetEvent(false);
        Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
        stop.WaitOne();
        server.Enabled = false;
        server.Dispose();
        Console.WriteLine("stopped as " + server.Status);
        return 0;
    }
}
