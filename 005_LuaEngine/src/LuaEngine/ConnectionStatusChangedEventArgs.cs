/*
 * Carries the new ConnectionStatus for a connection status change; the constructor sets it once
 * and subscribers can only read it.
 */
using System;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Security;
using System.Net.Sockets;

namespace LuaEngine
{
    public class ConnectionStatusChangedEventArgs : EventArgs
    {
        public ConnectionStatus Status { get; private set; }

        public ConnectionStatusChangedEventArgs(ConnectionStatus status)
        {
            Status = status;
        }
    }
}
