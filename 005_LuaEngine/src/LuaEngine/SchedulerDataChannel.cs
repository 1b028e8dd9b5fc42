using Quartz;
using Quartz.Impl;
using RetryPattern;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace LuaEngine
{
    /// <summary>
    /// Fires DataReceived each time the scheduled trigger fires, with empty payload fields.
    /// </summary>
    public class SchedulerDataChannel : IDataChannelReceive, IJobListener, ITriggerListener
    {
        private RetryExecutor retryExecutor;
        private IScheduler scheduler;

        public bool IsConnected
        {
            get
            {
                return this.isEnabled;
            }
        }

        private bool _isEnabled { get; set; }

        public int Id { get; set; } = -1;
        public int Port { get; set; }

        /// <summary>
        /// The value is stored only while a scheduler exists; setting false shuts the scheduler
        /// down.
        /// </summary>
        public bool isEnabled
        {

            get
            {
                return this._isEnabled;
            }
            set
            {
                if (this.scheduler != null)
                {
                    if (!value)
                        this.scheduler.Shutdown();
                    this._isEnabled = value;
                }
            }
        }

        /// <summary>
        /// A single durable job runs every 5 seconds from start. The fixed identities mean calling
        /// this twice on one scheduler fails with a duplicate key.
        /// </summary>
        public void AddTrigger()
        {
            // define the job and tie it to my job class
            IJobDetail job = JobBuilder.Create<DisallowConcurrentJob>()
               .WithIdentity("Load CSV", "IMPORT")
               .StoreDurably(true)
               .Build();

            // Trigger the job
            ITrigger trigger = TriggerBuilder.Create()
                .WithIdentity("CSV_small", "FREQUENTLY")
                .ForJob(job)
                .StartNow()
                .WithSimpleSchedule(x => x
                .WithIntervalInSeconds(5) //specify every five seconds
                .RepeatForever())
                .Build();

            this.scheduler.ScheduleJob(job, trigger);
        }

        public SchedulerDataChannel(string name)
        {
            this.Name = name;
            this.CreateScheduler();
            this.AddTrigger();
        }

        private void CreateScheduler()
        {
            // Result blocks the constructor until the scheduler has been created.
            this.scheduler = EventScheduler.Create(false).Result;
            this.scheduler.ListenerManager.AddJobListener(this, Quartz.Impl.Matchers.GroupMatcher<JobKey>.AnyGroup());
            this.scheduler.ListenerManager.AddTriggerListener(this, Quartz.Impl.Matchers.GroupMatcher<TriggerKey>.AnyGroup());
        }

        //IDataChannel interface implementation
        public bool LoggingEnabled { get; set; }
        public string Name { get; set; }
        public virtual string Type
        {
            get { return "scheduler"; }
        }

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        /// <summary>
        /// Start the scheduler if the channel is enabled
        /// </summary>
        public void Connect()
        {
            // Start runs only when enabled. Disabling shuts the scheduler down, so a later Start on
            // that same instance is refused by Quartz.
            if (this.isEnabled == true)
            {
                if (this.scheduler != null)
                    this.scheduler.Start();
            }
        }

        public void Disconnect()
        {
            if (this.scheduler != null)
                this.scheduler.Shutdown();
        }

        public Task JobExecutionVetoed(IJobExecutionContext context, CancellationToken cancellationToken = default)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Both this and TriggerFired raise DataReceived, so one firing can produce two events.
        /// </summary>
        public Task JobWasExecuted(IJobExecutionContext context, JobExecutionException jobException, CancellationToken cancellationToken = default)
        {
            DataReceived?.Invoke(this, new DataReceivedEventArgs() { Data = null, Length = 0, IP = null, Port = 0, Object = string.Empty });
            return Task.FromResult(true);
        }

        public Task JobToBeExecuted(IJobExecutionContext context, CancellationToken cancellationToken = default)
        {
            // The listeners match any group, so Quartz calls this on each run; a throw here would
            // stop the job, and its trigger with it.
            return Task.FromResult(true);
        }

        public Task TriggerFired(ITrigger trigger, IJobExecutionContext context, CancellationToken cancellationToken = default)
        {
            DataReceived?.Invoke(this, new DataReceivedEventArgs() { Data = null, Length = 0, IP = null, Port = 0, Object = string.Empty });
            return Task.FromResult(true);
        }

        public Task<bool> VetoJobExecution(ITrigger trigger, IJobExecutionContext context, CancellationToken cancellationToken = default)
        {
            return Task.FromResult(false);
        }


        public Task TriggerMisfired(ITrigger trigger, CancellationToken cancellationToken = default)
        {
            throw new NotImplementedException();
        }

        public Task TriggerComplete(ITrigger trigger, IJobExecutionContext context, SchedulerInstruction triggerInstructionCode, CancellationToken cancellationToken = default)
        {
            return Task.FromResult(true);
        }
    }
}
