/*
 * Holds one received payload for DataReceived handlers: the bytes and their valid length, the
 * sender's IP and port, and any parsed object.
 */
using System;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Security;
using System.Net.Sockets;

namespace LuaEngine
{
    public class DataReceivedEventArgs
    {
        public byte[] Data { get; set; }
        public int Length { get; set; }
        public int Port { get; set; }
        public string IP { get; set; }
        /// <summary>
        /// Joins IP and Port as IP:Port; a null IP leaves nothing before the colon.
        /// </summary>
        public string Source
        {
            get { return String.Format("{0}:{1}",IP,Port); }
        }
        public object Object { get; set; }

        public DataReceivedEventArgs()
        {
        }
    }
}
