/*
 * Wraps a TcpClient that connects to one address and port, sends text or bytes, and reports
 * incoming data through events. Connect opens the connection synchronously, raises Connected, then
 * starts an asynchronous read loop. In that loop, Receive finishes each read, passes the bytes to
 * BuildString, which raises DataReceived, and then posts the next read into the shared arData
 * buffer. A zero-byte read or an exception in the loop closes the client and raises Disconnected.
 * SendData does nothing until Connect has succeeded, and send errors are reported through
 * SockError rather than thrown.
 */
using System;
using System.Net.Sockets;
using System.Text;

public class TCPConnection : IDisposable
{
    #region Variables
    /// <summary>
    /// Null before Connect and after Disconnect or Dispose; every member checks this before
    /// touching the socket.
    /// </summary>
    private TcpClient objClient;
    private string m_ClientIP;
    public string address;
    public int port;
    #endregion

    #region Delegates

    public delegate void ConnectedEventHandler(TCPConnection sender);
    public event ConnectedEventHandler Connected;

    public delegate void DisconnectedEventHandler(TCPConnection sender);
    public event DisconnectedEventHandler Disconnected;

    public delegate void DataReceivedEventHandler(TCPConnection sender, string Data, long BytesReceived);
    public event DataReceivedEventHandler DataReceived;

    public delegate void SockErrorEventHandler(string errormsg, TCPConnection sender);
    public event SockErrorEventHandler SockError;




    public delegate void connectFailedEventHandler();
    public event connectFailedEventHandler connectFailed;

    #endregion

    #region Properties

    public bool IsConnected {
        get { return ((objClient != null) && (objClient.Connected)); }
        set { }
    }
    #endregion

    #region Public Methods

    /// <summary>
    /// Shared by all reads. The next BeginRead is posted only after BuildString has copied the
    /// bytes out, so reads never overlap in this buffer.
    /// </summary>
    private byte[] arData = new byte[8097]; // received data buffer
    private StringBuilder objText = new StringBuilder();

    public TCPConnection(string strDomain, int intPort)
    {
        this.address = strDomain;
        this.port = intPort;
    }

    /// <summary>
    /// Connect to a server
    /// </summary>
    public void Connect()
    {
        try {
            // Resolves and connects synchronously. If this throws, both SockError and
            // connectFailed are raised and no read loop starts.
            objClient = new TcpClient(address, port);
            if (Connected != null)
                Connected(this);
            objClient.ReceiveBufferSize = 8096;
            objClient.NoDelay = true;
            objClient.GetStream().BeginRead(arData, 0, 8096, Receive, null);
        } catch (Exception ex) {
            if (SockError != null)
                SockError(ex.Message, this);
            if (connectFailed != null)
                connectFailed();
        }
    }

    public void SendData(string Data)
    {
        try {
            if (objClient != null) {
                if (objClient.Connected) {
                    // ASCII encoding turns any character above 127 into '?', so only plain ASCII
                    // text arrives intact.
                    objClient.GetStream().Write(Encoding.ASCII.GetBytes(Data), 0, Encoding.ASCII.GetBytes(Data).Length);
                }
            }
        } catch (Exception ex) {
            if (SockError != null)
                SockError(ex.Message, this);
        }
    }

    public void SendData(byte[] Data)
    {
        try {
            if (objClient != null) {
                if (objClient.Connected) {
                    // Blocks until the bytes are written to the stream; a failure is reported via
                    // SockError and the connection is left as it is.
                    objClient.GetStream().Write(Data, 0, Data.Length);
                }
            }
        } catch (Exception ex) {
            if (SockError != null)
                SockError(ex.Message, this);
        }
    }

    /// <summary>
    /// Receive Callback
    /// </summary>
    /// <param name="ar">Holds info on the read from the server</param>
    private void Receive(IAsyncResult ar)
    {
        try {
            int bytesread;
            lock (objClient.GetStream()) {
                bytesread = objClient.GetStream().EndRead(ar);
            }

            // A zero-byte read means the remote side closed. The loop ends here without posting
            // another read, and the client is closed.
            if (bytesread < 1) {
                Disconnect();
                if (Disconnected != null)
                    Disconnected(this);
                return;
            }
            //Process the completed read
            BuildString(arData, 0, bytesread);


            //Wait for next read
            lock (objClient.GetStream())
                objClient.GetStream().BeginRead(arData, 0, 8096, Receive, null);
        } catch (Exception ex) {
            // Disconnected is raised only if objClient is still set. Closing and clearing it
            // afterwards makes IsConnected false.
            if (objClient != null)
                if (Disconnected != null)
                    Disconnected(this);
            Disconnect();

        }
    }

    /// <summary>
    /// Each byte becomes the character with the same code (0–255), one character per byte, so
    /// BytesReceived equals count. For example, bytes 72 and 105 give "Hi".
    /// </summary>
    private void BuildString(byte[] Bytes, int offset, int count)
    {
        // A fresh builder per read means each DataReceived carries only that chunk; a message
        // split across two reads arrives in two events.
        objText = new StringBuilder();
        for (int i = offset; i <= offset + count - 1; i++) {
            objText.Append(Char.ConvertFromUtf32(Bytes[i]));
        }
        if (DataReceived != null)
            DataReceived(this, objText.ToString(), objText.Length);

    }

    /// <summary>
    /// Disconnect from the server
    /// </summary>
    public void Disconnect()
    {
        // Raises no event itself, and the null check makes a second call harmless; Receive raises
        // Disconnected on its own.
        if (objClient != null) {
            objClient.Close();
            objClient = null;
        }
    }

    /// <summary>
    /// IDisposable method
    /// </summary>
    public void Dispose()
    {
        if (objClient != null) {
            objClient.Close();
            objClient = null;
        }
    }
    #endregion
}
