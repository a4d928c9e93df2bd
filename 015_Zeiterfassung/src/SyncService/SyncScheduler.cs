using System.Collections.Specialized;
using Common.Logging;
using Quartz;
using Quartz.Impl;
using Zeiterfassung.SyncService.Jobs;
using Zeiterfassung.SyncServiceConfig;
using TimeOfDay = Zeiterfassung.SyncServiceConfig.TimeOfDay;

namespace Zeiterfassung.SyncService
{
    /// <summary>
    /// Builds the Quartz scheduler of the service with its three jobs: the short-term messages
    /// every ShortInterval minutes, the long-term run daily at LongInterval, the WAWI sync every
    /// WawiSyncInterval minutes. The interval jobs run first at the start. One worker thread runs
    /// the jobs one after the other, since they share the facade and its caches. An interval run
    /// missed while another job ran is skipped; a missed daily run follows once.
    /// </summary>
    public static class SyncScheduler
    {
        public const string Group = "Zeiterfassung";

        // The config tool's defaults, for values missing from the settings.
        public const int DefaultShortInterval = 5;
        public const int DefaultLongIntervalHour = 3;
        public const int DefaultLongIntervalMinute = 15;
        public const int DefaultWawiSyncInterval = 60;

        private static readonly ILog Log = LogManager.GetLogger(typeof(SyncScheduler));

        public static readonly JobKey ShortTermJob = new JobKey("MessageHandlerShortTerm", Group);
        public static readonly JobKey LongTermJob = new JobKey("MessageHandlerLongTerm", Group);
        public static readonly JobKey WawiJob = new JobKey("WawiSynchronisation", Group);

        /// <summary>
        /// Returns the scheduler in standby, with the jobs scheduled; Start() starts it.
        /// </summary>
        public static IScheduler Create(Settings settings)
        {
            NameValueCollection properties = new NameValueCollection
            {
                { "quartz.scheduler.instanceName", "ZeiterfassungSyncService" },
                { "quartz.threadPool.threadCount", "1" },
            };
            IScheduler scheduler = new StdSchedulerFactory(properties).GetScheduler().GetAwaiter().GetResult();

            int shortInterval = settings.ShortInterval;
            if (shortInterval < 1)
            {
                Log.Warn("ShortInterval " + shortInterval + " ungültig, es gilt " + DefaultShortInterval + ".");
                shortInterval = DefaultShortInterval;
            }
            int wawiInterval = settings.WawiSyncInterval;
            if (wawiInterval < 1)
            {
                Log.Warn("WawiSyncInterval " + wawiInterval + " ungültig, es gilt " + DefaultWawiSyncInterval + ".");
                wawiInterval = DefaultWawiSyncInterval;
            }
            TimeOfDay longInterval = settings.LongInterval;
            if (longInterval == null || longInterval.Hour < 0 || longInterval.Hour > 23 || longInterval.Minute < 0 || longInterval.Minute > 59)
            {
                Log.Warn("LongInterval ungültig, es gilt " + DefaultLongIntervalHour + ":" + DefaultLongIntervalMinute + ".");
                longInterval = new TimeOfDay { Hour = DefaultLongIntervalHour, Minute = DefaultLongIntervalMinute };
            }

            Schedule<MessageHandlerShortTerm>(scheduler, ShortTermJob, TriggerBuilder.Create().StartNow()
                .WithSimpleSchedule(s => s.WithIntervalInMinutes(shortInterval).RepeatForever().WithMisfireHandlingInstructionNextWithRemainingCount()));
            Schedule<MessageHandlerLongTerm>(scheduler, LongTermJob, TriggerBuilder.Create()
                .WithSchedule(CronScheduleBuilder.DailyAtHourAndMinute(longInterval.Hour, longInterval.Minute).WithMisfireHandlingInstructionFireAndProceed()));
            Schedule<WawiSynchronisation>(scheduler, WawiJob, TriggerBuilder.Create().StartNow()
                .WithSimpleSchedule(s => s.WithIntervalInMinutes(wawiInterval).RepeatForever().WithMisfireHandlingInstructionNextWithRemainingCount()));

            Log.Info("Jobs geplant: Kurzzeit alle " + shortInterval + " min, Langzeit täglich " + longInterval.Hour.ToString("00") + ":" + longInterval.Minute.ToString("00") + ", WAWI alle " + wawiInterval + " min.");
            return scheduler;
        }

        private static void Schedule<T>(IScheduler scheduler, JobKey key, TriggerBuilder trigger) where T : IJob
        {
            IJobDetail job = JobBuilder.Create<T>().WithIdentity(key).Build();
            scheduler.ScheduleJob(job, trigger.WithIdentity(key.Name, Group).Build()).GetAwaiter().GetResult();
        }
    }
}
