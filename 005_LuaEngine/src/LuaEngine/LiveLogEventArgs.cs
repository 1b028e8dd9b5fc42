using System;

namespace LuaEngine
{
    /// <summary>
    /// One received message for the live log: its text and the channel and source it came from.
    /// </summary>
    public class LiveLogEventArgs : EventArgs
    {
        public string DataReceivedString { get; set; }
        public int DataChannelId { get; set; }
        public string DataChannelName { get; set; }
        public string Source { get; set; }
    }
}
