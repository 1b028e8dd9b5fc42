// Stand-in for a Pathfinder Core routing controller's text control port, the server a
// PathfinderCoreDataChannel logs in to. It holds a small property tree in memory (nodes such as
// "Routers#1.Destinations#1", each with name=value properties) and answers, line by line:
//   Login <user> <pass>          -> login successful (any credentials)
//   get <path> [<prop>]          -> indi <path> <props>; for a path that only has children
//                                   ("." for the top) one "indi <child>" line per child;
//                                   indi NONE <path> for an unknown path or property
//   set <path> <p>=<v>[,<p>=<v>] -> stores the values and sends "indi <path> <p>=<v>" (with the
//                                   request's $SETID) to every client subscribed to the path
//   sub / unsub <path> [<prop>]  -> starts / stops those updates for the client
// Before a client logs in every other command gets "login none". Each reply carries the
// request's trailing $ tags ($TXID, $RESYNC, ...). Devices#0 reports AllServicesLoaded=True,
// LoadComplete=True and SystemStartupState=Complete.
//
//   mono PathfinderCore.exe [port (default 9600)] [address to listen on (default 127.0.0.1)]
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
    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 9600;
        IPAddress address = args.Length > 1 ? IPAddress.Parse(args[1]) : IPAddress.Loopback;
        var server = new PathfinderCoreServer(address, port);
        server.Received += line => Console.WriteLine("< {0}", line);
        Console.WriteLine("Pathfinder Core stand-in listening on {0}:{1}", address, server.Port);
        Thread.Sleep(Timeout.Infinite);
    }
}

public class PathfinderCoreServer : IDisposable
{
    class Client
    {
        public TcpClient Tcp;
        public StreamWriter Writer;
        public bool LoggedIn;
        public HashSet<string> Subs = new HashSet<string>();
    }

    readonly object sync = new object();
    readonly TcpListener listener;
    readonly List<Client> clients = new List<Client>();
    readonly Dictionary<string, Dictionary<string, string>> tree = new Dictionary<string, Dictionary<string, string>>();

    /// <summary>Each non-empty line a client sends, as received.</summary>
    public event Action<string> Received;
    public int Port { get; }

    public PathfinderCoreServer(IPAddress address, int port)
    {
        Set("Devices#0", "AllServicesLoaded", "True");
        Set("Devices#0", "LoadComplete", "True");
        Set("Devices#0", "SystemStartupState", "Complete");
        Set("Devices#0", "Name", "Core stand-in");
        Set("Routers#1.Destinations#1", "Name", "Studio A");
        Set("Routers#1.Destinations#1", "Source", "1");
        Set("Routers#1.Destinations#2", "Name", "Studio B");
        Set("Routers#1.Destinations#2", "Source", "2");
        Set("MemorySlots#1", "Value", "0");
        listener = new TcpListener(address, port);
        listener.Start();
        Port = ((IPEndPoint)listener.LocalEndpoint).Port;
        new Thread(Accept) { IsBackground = true }.Start();
    }

    /// <summary>Stores a value (making the node if new) and sends it to the path's subscribers.</summary>
    public void Set(string path, string prop, string value, string setIdTag = null)
    {
        lock (sync)
        {
            if (!tree.TryGetValue(path, out var props))
                tree[path] = props = new Dictionary<string, string>();
            props[prop] = value;
            string line = "indi " + path + " " + Format(prop, value) + (setIdTag != null ? " " + setIdTag : "");
            foreach (var c in clients.Where(c => c.LoggedIn && (c.Subs.Contains(path) || c.Subs.Contains(path + " " + prop))))
                Write(c, line);
        }
    }

    /// <summary>Forgets every client's login, as a restarted controller would.</summary>
    public void LogoutAll()
    {
        lock (sync) clients.ForEach(c => c.LoggedIn = false);
    }

    void Accept()
    {
        try
        {
            while (true)
            {
                var client = new Client { Tcp = listener.AcceptTcpClient() };
                client.Writer = new StreamWriter(client.Tcp.GetStream(), Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
                lock (sync) clients.Add(client);
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }
        catch (SocketException) { }
        catch (ObjectDisposedException) { }
    }

    void Serve(Client client)
    {
        try
        {
            var reader = new StreamReader(client.Tcp.GetStream(), Encoding.ASCII);
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length == 0) continue;
                Received?.Invoke(line);
                lock (sync) Answer(client, line);
            }
        }
        catch (IOException) { }
        catch (ObjectDisposedException) { }
        lock (sync) clients.Remove(client);
        client.Tcp.Close();
    }

    void Answer(Client client, string line)
    {
        // Trailing "$NAME" or "$NAME=value" words are tags, given back on each reply.
        Match tagMatch = Regex.Match(line, @"(\s+\$\S+)*$");
        string tags = tagMatch.Value;
        string[] words = line.Substring(0, tagMatch.Index).Split(new[] { ' ' }, 3, StringSplitOptions.RemoveEmptyEntries);
        string verb = words[0].ToLowerInvariant();
        string path = words.Length > 1 ? words[1] : "";
        string rest = words.Length > 2 ? words[2].Trim() : "";

        if (verb == "login")
        {
            client.LoggedIn = true;
            Write(client, "login successful" + tags);
            return;
        }
        if (!client.LoggedIn)
        {
            Write(client, "login none" + tags);
            return;
        }
        tree.TryGetValue(path, out var props);
        switch (verb)
        {
            case "get":
                if (props != null && (rest == "" || props.ContainsKey(rest)))
                {
                    Write(client, "indi " + path + " " + string.Join(",", props.Where(p => rest == "" || p.Key == rest).Select(p => Format(p.Key, p.Value))) + tags);
                    return;
                }
                string prefix = path == "." ? "" : path + ".";
                var children = tree.Keys.Where(k => rest == "" && k.StartsWith(prefix))
                    .Select(k => prefix + k.Substring(prefix.Length).Split('.')[0]).Distinct().ToList();
                if (children.Count > 0)
                {
                    children.ForEach(child => Write(client, "indi " + child + tags));
                    return;
                }
                break;
            case "set":
                if (props == null || rest == "") break;
                string setId = Regex.Match(tags, @"\$SETID=\S*").Value;
                foreach (var pair in ParseAssignments(rest))
                    Set(path, pair.Key, pair.Value, setId == "" ? null : setId);
                return;
            case "sub":
            case "unsub":
                if (props == null) break;
                string key = rest == "" ? path : path + " " + rest;
                if (verb == "sub") client.Subs.Add(key); else client.Subs.Remove(key);
                return;
        }
        Write(client, "indi NONE " + (path + " " + rest).Trim() + tags);
    }

    /// <summary>Splits "a=1,b=\"x, y\",c=[1,2],d=%BeginEncap%...%EndEncap%" into name/value pairs.</summary>
    static IEnumerable<KeyValuePair<string, string>> ParseAssignments(string text)
    {
        foreach (Match m in Regex.Matches(text, @"([^=,\s]+)=(""(?<v>[^""]*)""|(?<v>\[[^\]]*\])|(?<v>%BeginEncap%.*?%EndEncap%)|(?<v>[^,]*))"))
            yield return new KeyValuePair<string, string>(m.Groups[1].Value, m.Groups["v"].Value);
    }

    static string Format(string prop, string value)
    {
        bool plain = value.StartsWith("[") || value.StartsWith("%BeginEncap%") || (value.IndexOf(' ') < 0 && value.IndexOf(',') < 0);
        return prop + "=" + (plain ? value : "\"" + value + "\"");
    }

    static void Write(Client client, string line)
    {
        try { client.Writer.WriteLine(line); }
        catch (IOException) { }
        catch (ObjectDisposedException) { }
    }

    public void Dispose()
    {
        listener.Stop();
        lock (sync) clients.ForEach(c => c.Tcp.Close());
    }
}
