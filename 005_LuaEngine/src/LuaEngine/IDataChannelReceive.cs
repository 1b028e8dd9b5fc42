using System;

namespace LuaEngine
{
    public interface IDataChannelReceive
    {
        string Name { get; set; }
        void Connect();
        void Disconnect();
        /// <summary>
        /// Read-only so that only the channel itself reports its link state, changed through
        /// Connect and Disconnect.
        /// </summary>
        bool IsConnected { get; }
        int Port { get; set; }
        string Type { get; }
        /// <summary>
        /// Raised with each block of incoming data; subscribers dispatch it to the script matching
        /// Id.
        /// </summary>
        event EventHandler<DataReceivedEventArgs> DataReceived;
        /// <summary>
        /// This is the Id for the cript in ScriptState engine for use with eventing
        /// </summary>
        int Id { get; set; }
        /// <summary>
        /// Determines if Received data is logged to the console
        /// </summary>
        bool LoggingEnabled { get; set; }
    }

    /// <summary>
    /// Disposed is terminal, separate from Disconnected, so a released channel is not reconnected.
    /// </summary>
    public enum ConnectionStatus
    {
        Disconnected,
        Connecting,
        Connected,
        Disposed
    }
    /// <summary>
    /// Function to call
    /// </summary>
    public enum AvailableCallbacks
    {
        None,
        DataReceivedBytes,
        DataReceivedUtf8,
        /// <summary>
        /// Unlike the other members, which name a payload format, this member names a source
        /// device.
        /// </summary>
        AxiaDataReceived,
        DataReceivedJson,
        DataReceivedXml,
        DataReceivedSpaceDelimit,
    }
}
