/*
 * Watches one folder through a FileSystemWatcher and turns each create, change, delete or rename
 * of a matching file into a DataReceived event followed by a FileWatcherStatusChanged event.
 * Setting isEnabled drives Connect and Disconnect, and the watcher field is the only connected
 * state, which IsConnected reads. FilePath and Filter must be set before connecting, because they
 * are read only when the watcher is built.
 */
using System;
using System.IO;
using System.Text;

namespace LuaEngine
{
    /// <summary>
    /// Watches the folder FilePath for files matching Filter. Each change raises DataReceived with
    /// the changed file's full path as data (the change record as the object) and
    /// FileWatcherStatusChanged with the same record, kept in LastUpdated.
    /// </summary>
    public class FileWatcherDataChannel : IDataChannelReceive
    {
        /// <summary>
        /// Set only after the watcher is fully configured, so a failed start leaves it null and the
        /// channel reads as disconnected.
        /// </summary>
        private FileSystemWatcher watcher;
        private bool _isEnabled;

        public event EventHandler<DataReceivedEventArgs> DataReceived;
        public event EventHandler<FileWatcherChangedEventArgs> FileWatcherStatusChanged;

        public int Id { get; set; } = -1;
        public string Name { get; set; }
        public bool LoggingEnabled { get; set; }
        public int Port { get; set; }
        public string FilePath { get; set; } = "";
        public string Filter { get; set; } = "*.*";
        public LastUpdatedFileWatch LastUpdated { get; private set; }

        public bool IsConnected
        {
            get { return watcher != null; }
        }

        public virtual string Type
        {
            get { return "fileWatcher"; }
        }

        /// <summary>
        /// Turning true starts watching and turning false stops; setting the same value again does
        /// nothing.
        /// </summary>
        public bool isEnabled
        {
            get
            {
                return _isEnabled;
            }
            set
            {
                if (_isEnabled != value)
                {
                    _isEnabled = value;
                    if (value)
                        Connect();
                    else
                        Disconnect();
                }
            }
        }

        /// <summary>
        /// Starts watching; does nothing while already watching. A missing folder is logged and
        /// leaves the channel disconnected.
        /// </summary>
        public void Connect()
        {
            if (watcher != null)
                return;
            try
            {
                var w = new FileSystemWatcher(FilePath, Filter);
                // Attribute-only and security changes are not in this filter, so they raise
                // nothing.
                w.NotifyFilter = NotifyFilters.FileName | NotifyFilters.LastWrite | NotifyFilters.Size;
                w.Created += OnChanged;
                w.Changed += OnChanged;
                w.Deleted += OnChanged;
                // A rename passes RenamedEventArgs, which derives from FileSystemEventArgs, so the
                // same handler serves it; FullPath is then the new name.
                w.Renamed += OnChanged;
                w.EnableRaisingEvents = true;
                watcher = w;
            }
            catch (Exception ex)
            {
                Engine.Logger?.Warn($"{ToString()} An exception occurred while starting to watch", ex);
            }
        }

        private void OnChanged(object sender, FileSystemEventArgs e)
        {
            try
            {
                var status = new LastUpdatedFileWatch()
                {
                    LastUpdatedType = e.ChangeType,
                    LastUpdatedTime = DateTime.Now,
                    FullPath = e.FullPath,
                    Name = e.Name
                };
                // Holds only the most recent change; a burst of changes leaves just the last one
                // here.
                LastUpdated = status;
                if (LoggingEnabled)
                    Engine.Logger?.Debug($"{ToString()} {e.ChangeType} {e.FullPath}");

                // The payload is the full path as UTF-8 bytes, so Length is its byte count.
                byte[] data = Encoding.UTF8.GetBytes(e.FullPath);
                // If a DataReceived handler throws, the catch below logs it and
                // FileWatcherStatusChanged is skipped for that change.
                DataReceived?.Invoke(this, new DataReceivedEventArgs() { Data = data, Length = data.Length, IP = null, Port = 0, Object = status });
                FileWatcherStatusChanged?.Invoke(this, new FileWatcherChangedEventArgs(status));
            }
            catch (Exception ex)
            {
                Engine.Logger?.Warn($"{ToString()} An exception occurred while handling a change", ex);
            }
        }

        public void Disconnect()
        {
            // Clearing the field first makes IsConnected false at once and lets a later Connect
            // build a new watcher.
            var w = watcher;
            watcher = null;
            if (w != null)
            {
                w.EnableRaisingEvents = false;
                w.Dispose();
            }
        }

        public override string ToString()
        {
            // The null fallbacks keep Path.Combine from throwing when FilePath or Filter is null.
            return String.Format("FileWatcher {0} {1}", Name, Path.Combine(FilePath ?? "", Filter ?? ""));
        }
    }
}
