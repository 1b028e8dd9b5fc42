/*
 * Tests TCPConnection against a loopback TcpListener on an ephemeral port. One test connects,
 * sends a string and raw bytes, checks what the server receives, writes a reply that must come
 * back through DataReceived, then closes the server side and waits for Disconnected. The other
 * test frees a port and expects Connect to report through SockError. Events reach the test thread
 * through reset events and a blocking collection, each wait bounded by ten seconds.
 */
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

public class TCPConnectionTests
{
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

    /// <summary>
    /// Reads until at least count characters have accumulated or the peer closes (Read returns 0).
    /// The result may be longer than count, and a read that blocks past ten seconds throws.
    /// </summary>
    static string ReadAtLeast(NetworkStream stream, int count)
    {
        var sb = new StringBuilder();
        var buffer = new byte[256];
        stream.ReadTimeout = 10000;
        while (sb.Length < count)
        {
            int n = stream.Read(buffer, 0, buffer.Length);
            if (n == 0) break;
            sb.Append(Encoding.ASCII.GetString(buffer, 0, n));
        }
        return sb.ToString();
    }

    [Fact]
    public void J7_ConnectSendReceiveAndRemoteClose()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        var connected = new ManualResetEventSlim();
        var disconnected = new ManualResetEventSlim();
        var received = new BlockingCollection<string>();

        var connection = new TCPConnection("127.0.0.1", port);
        connection.Connected += s => connected.Set();
        connection.Disconnected += s => disconnected.Set();
        connection.DataReceived += (s, data, count) => received.Add(data);
        connection.Connect();
        Assert.True(connected.Wait(Wait));
        Assert.True(connection.IsConnected);

        using (var server = listener.AcceptTcpClient())
        {
            var stream = server.GetStream();
            connection.SendData("hello\r\n");
            connection.SendData(new byte[] { 0x41, 0x42 });
            // Nine characters: seven from "hello\r\n" plus "AB" from bytes 0x41 and 0x42.
            Assert.Equal("hello\r\nAB", ReadAtLeast(stream, 9));

            var reply = Encoding.ASCII.GetBytes("reply");
            stream.Write(reply, 0, reply.Length);
            string got = "";
            while (got.Length < 5 && received.TryTake(out var part, Wait)) got += part;
            Assert.Equal("reply", got);
        }
        listener.Stop();
        Assert.True(disconnected.Wait(Wait));
        connection.Dispose();
    }

    [Fact]
    public void J7_RefusedConnectRaisesSockError()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        // Stopping the listener leaves the port with nothing listening, so the connect attempt is
        // refused.
        listener.Stop();

        string error = null;
        var connection = new TCPConnection("127.0.0.1", port);
        connection.SockError += (msg, c) => error = msg;
        connection.Connect();
        // This check runs right after Connect with no wait, so SockError must be raised before
        // Connect returns.
        Assert.NotNull(error);
        Assert.False(connection.IsConnected);
    }
}
