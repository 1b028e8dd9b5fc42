using System;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// Event timer: once connected, it raises DataReceived each day at Time (local time of day)
    /// while Enabled. The payload is empty; scripts with no callback get the channel id.
    /// </summary>
    public class LuaTimer : IDataChannelReceive
    {
        private Timer timer;
        private readonly object sync = new object();

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        public int Id { get; set; } = -1;
        public string Name { get; set; }
        public bool LoggingEnabled { get; set; }
        public int Port { get; set; }
        /// <summary>
        /// Time of day it fires, for example 06:30:00.
        /// </summary>
        public TimeSpan Time { get; set; }
        /// <summary>
        /// Checked when the time comes, so a disabled timer keeps its schedule but stays silent.
        /// </summary>
        public bool Enabled { get; set; }

        public bool IsConnected
        {
            get { return timer != null; }
        }

        public virtual string Type
        {
            get { return "eventTimer"; }
        }

        public void Connect()
        {
            lock (sync)
            {
                if (timer == null)
                    timer = new Timer(Fire, null, DueTime(TimeSpan.Zero), Timeout.InfiniteTimeSpan);
            }
        }

        /// <summary>
        /// Time left until the next Time of day more than margin ahead, today or else tomorrow.
        /// </summary>
        private TimeSpan DueTime(TimeSpan margin)
        {
            DateTime now = DateTime.Now;
            DateTime next = now.Date + Time;
            if (next <= now + margin)
                next = next.AddDays(1);
            return next - now;
        }

        private void Fire(object state)
        {
            if (Enabled)
            {
                try
                {
                    if (LoggingEnabled)
                        Engine.Logger?.Debug($"{ToString()} fired");
                    DataReceived?.Invoke(this, new DataReceivedEventArgs() { Data = new byte[0], Length = 0, IP = null, Port = 0, Object = string.Empty });
                }
                catch (Exception ex)
                {
                    Engine.Logger?.Warn($"{ToString()} An exception occurred while firing", ex);
                }
            }

            lock (sync)
            {
                // Rescheduled from the clock each time, so the next day's run does not drift; the
                // margin keeps a timer that woke a little early from firing twice.
                timer?.Change(DueTime(TimeSpan.FromSeconds(1)), Timeout.InfiniteTimeSpan);
            }
        }

        public void Disconnect()
        {
            lock (sync)
            {
                timer?.Dispose();
                timer = null;
            }
        }

        public override string ToString()
        {
            return String.Format("EventTimer {0} {1}", Name, Time);
        }
    }
}
