/*
 * Carries a LastUpdatedFileWatch value for file-watcher change events; it is set once by the
 * constructor and read-only afterwards.
 */
using System;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Security;
using System.Net.Sockets;

namespace LuaEngine
{
	public class FileWatcherChangedEventArgs : EventArgs
	{
		public LastUpdatedFileWatch Status { get; private set; }

		public FileWatcherChangedEventArgs(LastUpdatedFileWatch status)
		{
			Status = status;
		}
	}
}
