// Stand-in for an Axia (Livewire) audio node's control port, the device an AxiaRxDataChannel
// talks to. It keeps five GPI and five GPO pins per port ('h' high, 'l' low) and a GPO source
// address per port, answers "GPI", "GPO" and "CFG GPO" (all ports, or one with a port number)
// from that state, takes "GPO <port> <pins>" and "CFG GPO <port> SRCA:\"<address>\"" to change
// it and pushes the changed line to every connected client. "VER" names it; LOGIN is accepted
// silently; anything else gets an ERROR line. The inputs change from outside, as a real node's do:
// "GPI <port> <pins>" typed on its console sets them and is pushed the same way.
//
//   mono AxiaNode.exe [port (default 93)] [number of GPIO ports (default 8)]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

static class Program
{
    static readonly object sync = new object();
    static readonly List<StreamWriter> clients = new List<StreamWriter>();
    static readonly SortedDictionary<int, string> gpi = new SortedDictionary<int, string>();
    static readonly SortedDictionary<int, string> gpo = new SortedDictionary<int, string>();
    static readonly SortedDictionary<int, string> srca = new SortedDictionary<int, string>();

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 93;
        int ports = args.Length > 1 ? int.Parse(args[1]) : 8;
        for (int p = 1; p <= ports; p++)
        {
            gpi[p] = "hhhhh";
            gpo[p] = "hhhhh";
            srca[p] = "";
        }

        new Thread(ReadConsole) { IsBackground = true }.Start();
        var listener = new TcpListener(IPAddress.Any, port);
        listener.Start();
        Console.WriteLine("Axia node stand-in listening on port {0} with {1} GPIO ports", port, ports);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    static void Serve(TcpClient client)
    {
        var stream = client.GetStream();
        var reader = new StreamReader(stream, Encoding.ASCII);
        var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
        lock (sync) clients.Add(writer);
        Console.WriteLine("client {0} connected", client.Client.RemoteEndPoint);
        try
        {
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length == 0) continue;
                Console.WriteLine("< {0}", line);
                lock (sync)
                {
                    foreach (string reply in Answer(line, writer))
                        writer.WriteLine(reply);
                }
            }
        }
        catch (IOException) { }
        lock (sync) clients.Remove(writer);
        client.Close();
        Console.WriteLine("client disconnected");
    }

    /// <summary>The lines sent back to the asking client; changes are pushed to all clients.</summary>
    static IEnumerable<string> Answer(string line, StreamWriter asker)
    {
        string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
        string command = words[0].ToUpperInvariant();
        if (command == "LOGIN") return new string[0];
        if (command == "VER") return new[] { string.Format("VER LWRP:1.4 DEVN:\"AxiaNode stand-in\" NGPI:{0} NGPO:{0}", gpi.Count) };

        if ((command == "GPI" || command == "GPO") && words.Length <= 2)
        {
            var table = command == "GPI" ? gpi : gpo;
            return Select(table, words.Length == 2 ? words[1] : null, (p, pins) => command + " " + p + " " + pins);
        }
        if (command == "GPO" && SetPins(gpo, command, words))
            return new string[0];
        if (command == "CFG" && words.Length >= 2 && words[1].ToUpperInvariant() == "GPO")
        {
            if (words.Length <= 3)
                return Select(srca, words.Length == 3 ? words[2] : null, (p, a) => "CFG GPO " + p + " SRCA:\"" + a + "\"");
            Match m = Regex.Match(line, "SRCA:\"([^\"]*)\"");
            if (int.TryParse(words[2], out int cfgPort) && srca.ContainsKey(cfgPort) && m.Success)
            {
                srca[cfgPort] = m.Groups[1].Value;
                Push("CFG GPO " + cfgPort + " SRCA:\"" + srca[cfgPort] + "\"");
                return new string[0];
            }
        }
        return new[] { "ERROR 1000 \"bad command: " + line + "\"" };
    }

    /// <summary>"GPO|GPI port pins": sets that port's pins and pushes the changed line.</summary>
    static bool SetPins(SortedDictionary<int, string> table, string command, string[] words)
    {
        if (words.Length != 3 || !int.TryParse(words[1], out int port) || !table.ContainsKey(port) || !Regex.IsMatch(words[2], "^[hlHL]{5}$"))
            return false;
        table[port] = words[2].ToLowerInvariant();
        Push(command + " " + port + " " + table[port]);
        return true;
    }

    static void ReadConsole()
    {
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            lock (sync)
            {
                if (!(words.Length > 0 && words[0].ToUpperInvariant() == "GPI" && SetPins(gpi, "GPI", words)))
                    Console.WriteLine("console: GPI <port> <pins>, for example GPI 1 lhhhh");
            }
        }
    }

    static IEnumerable<string> Select(SortedDictionary<int, string> table, string port, Func<int, string, string> format)
    {
        if (port == null)
            return table.Select(kv => format(kv.Key, kv.Value)).ToList();
        if (int.TryParse(port, out int p) && table.ContainsKey(p))
            return new[] { format(p, table[p]) };
        return new[] { "ERROR 1001 \"no such port: " + port + "\"" };
    }

    static void Push(string line)
    {
        foreach (var client in clients.ToList())
        {
            try { client.WriteLine(line); } catch (IOException) { clients.Remove(client); }
        }
    }
}
