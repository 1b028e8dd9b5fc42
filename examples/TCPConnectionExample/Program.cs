using System;
using System.Threading;

// Connects to the host and port on the command line, sends a line, prints what comes back for a
// few seconds, then disconnects.
class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2)
        {
            Console.WriteLine("usage: TCPConnectionExample.exe <host> <port> [line]");
            return 1;
        }
        var connection = new TCPConnection(args[0], int.Parse(args[1]));
        connection.Connected += c => Console.WriteLine("connected to " + c.address + ":" + c.port);
        connection.DataReceived += (c, data, count) => Console.Write(data);
        connection.Disconnected += c => Console.WriteLine("disconnected by the remote end");
        connection.SockError += (message, c) => Console.WriteLine("error: " + message);
        connection.Connect();
        if (!connection.IsConnected) return 2;
        connection.SendData((args.Length > 2 ? args[2] : "hello") + "\r\n");
        Thread.Sleep(3000);
        connection.Disconnect();
        Console.WriteLine("disconnected");
        return 0;
    }
}
