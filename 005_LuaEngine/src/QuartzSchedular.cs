/*
 * Quartz scheduling helpers. Create fetches the default scheduler and starts it unless start is
 * false, which lets a caller add jobs before starting. EventScheduleJob writes one console line.
 * DisallowConcurrentJob stores LastExecuted in its job data, waits one to four seconds, then
 * throws in one run out of four on average.
 */
using Quartz;
using Quartz.Impl;
using System;
using System.Threading.Tasks;
using LuaEngine;

/// <summary>
/// Quartz will not run two instances of this job detail at once, and saves its JobDataMap after
/// each run, so LastExecuted persists.
/// </summary>
[DisallowConcurrentExecution]
[PersistJobDataAfterExecution]
public class DisallowConcurrentJob : IJob
{
    private static readonly Random Random = new Random();
    public async Task Execute(IJobExecutionContext context)
    {
        context.JobDetail.JobDataMap.Put("LastExecuted", DateTime.Now);
        await Task.Delay(TimeSpan.FromSeconds(Random.Next(1, 5)));

        if (Random.Next(4) == 0)
        {
            throw new Exception("Fatal error example!");
        }
    }
}

public static class EventScheduler
{
    public  class EventScheduleJob : IJob
    {
        public async Task Execute(IJobExecutionContext context)
        {
            await Console.Out.WriteLineAsync("Greetings from HelloJob!");
        }
    }

    public static async Task<IScheduler> Create(bool start = true)
    {
        IScheduler scheduler = await StdSchedulerFactory.GetDefaultScheduler();

        if (start)
            await scheduler.Start();

        return scheduler;
    }

}
