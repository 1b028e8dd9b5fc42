/*
 * Fulfils the data-receive channel contract with empty Connect and Disconnect bodies, and nothing
 * in this class raises DataReceived.
 */
using System;

namespace LuaEngine.Data
{
    /// <summary>
    /// This dataReceivedEvent is called when a job sends data
    /// </summary>
    internal class HangFireEvent: IDataChannelReceive
    {
        public string Name { get; set; }
        /// <summary>
        /// Get-only with no initializer, so it always reads false; Type likewise stays null.
        /// </summary>
        public bool IsConnected { get; }
        public int Port { get; set; }
        public string Type { get; }
        public int Id { get; set; }
        public event EventHandler<DataReceivedEventArgs> DataReceived;
        public bool LoggingEnabled { get; set; }

        public void Connect()
        {
        }

        public void Disconnect()
        {
        }
    }
}
