/*
 * Tests that the service's scheduler builds its three jobs with triggers taken from Settings,
 * falls back to defaults when intervals are missing, and that the built executable starts in the
 * console and stops. The scheduler tests change Settings.Instance, call SyncScheduler.Create with
 * it, and read jobs and triggers through Quartz's task-returning API, blocking on Result or Wait.
 * In a finally block they shut the scheduler down and restore the settings for the other tests in
 * the collection. The process test runs the executable under mono with the fixture's settings file
 * and reads its output until the ERP job has run.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Quartz;
using Quartz.Impl.Matchers;
using Xunit;
using Zeiterfassung.SyncService;
using Zeiterfassung.SyncService.Jobs;
using Zeiterfassung.SyncServiceConfig;
using TimeOfDay = Zeiterfassung.SyncServiceConfig.TimeOfDay;

namespace Zeiterfassung.Tests
{
    /// <summary>The service's scheduler and its start and stop.</summary>
    [Collection("SyncService")]
    public class SyncServiceSchedulerTests
    {
        private readonly SyncServiceFixture _fixture;

        public SyncServiceSchedulerTests(SyncServiceFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void TheSchedulerHoldsTheThreeJobsWithTheTriggersOfTheSettings()
        {
            Settings settings = Settings.Instance;
            // Saved so the finally block can put back the fixture's intervals.
            int shortInterval = settings.ShortInterval, wawiInterval = settings.WawiSyncInterval;
            TimeOfDay longInterval = settings.LongInterval;
            settings.ShortInterval = 7;
            settings.WawiSyncInterval = 45;
            settings.LongInterval = new TimeOfDay { Hour = 2, Minute = 30 };
            IScheduler scheduler = SyncScheduler.Create(settings);
            try
            {
                // Quartz returns tasks; Result blocks until the job keys of the service's group
                // are known.
                var jobs = scheduler.GetJobKeys(GroupMatcher<JobKey>.GroupEquals(SyncScheduler.Group)).Result;
                Assert.Equal(3, jobs.Count);
                Assert.Equal(typeof(MessageHandlerShortTerm), scheduler.GetJobDetail(SyncScheduler.ShortTermJob).Result.JobType);
                Assert.Equal(typeof(MessageHandlerLongTerm), scheduler.GetJobDetail(SyncScheduler.LongTermJob).Result.JobType);
                Assert.Equal(typeof(WawiSynchronisation), scheduler.GetJobDetail(SyncScheduler.WawiJob).Result.JobType);
                // Quartz will not start the ERP job while an earlier run of it is still going.
                Assert.True(scheduler.GetJobDetail(SyncScheduler.WawiJob).Result.ConcurrentExecutionDisallowed);

                // Single() also checks that each job has exactly one trigger.
                var shortTrigger = (ISimpleTrigger)scheduler.GetTriggersOfJob(SyncScheduler.ShortTermJob).Result.Single();
                Assert.Equal(TimeSpan.FromMinutes(7), shortTrigger.RepeatInterval);
                var longTrigger = (ICronTrigger)scheduler.GetTriggersOfJob(SyncScheduler.LongTermJob).Result.Single();
                // Quartz cron fields are seconds, minutes, hours, day of month, month and day of
                // week; Hour 2 and Minute 30 give 02:30:00 each day, and "?" leaves the day of
                // month open.
                Assert.Equal("0 30 2 ? * *", longTrigger.CronExpressionString);
                var wawiTrigger = (ISimpleTrigger)scheduler.GetTriggersOfJob(SyncScheduler.WawiJob).Result.Single();
                Assert.Equal(TimeSpan.FromMinutes(45), wawiTrigger.RepeatInterval);

                // Start and stop without letting the jobs run.
                scheduler.PauseAll().Wait();
                // Because all triggers were paused first, starting the scheduler fires no job.
                scheduler.Start().Wait();
                Assert.True(scheduler.IsStarted);
            }
            finally
            {
                // Shutdown(true) waits for running jobs to finish before returning.
                scheduler.Shutdown(true).Wait();
                settings.ShortInterval = shortInterval;
                settings.WawiSyncInterval = wawiInterval;
                settings.LongInterval = longInterval;
            }
            Assert.True(scheduler.IsShutdown);
        }

        [Fact]
        public void MissingIntervalsFallBackToTheConfigToolsDefaults()
        {
            Settings settings = Settings.Instance;
            int shortInterval = settings.ShortInterval;
            TimeOfDay longInterval = settings.LongInterval;
            // 0 and null stand for intervals the settings file does not give.
            settings.ShortInterval = 0;
            settings.LongInterval = null;
            IScheduler scheduler = SyncScheduler.Create(settings);
            try
            {
                var shortTrigger = (ISimpleTrigger)scheduler.GetTriggersOfJob(SyncScheduler.ShortTermJob).Result.Single();
                Assert.Equal(TimeSpan.FromMinutes(SyncScheduler.DefaultShortInterval), shortTrigger.RepeatInterval);
                var longTrigger = (ICronTrigger)scheduler.GetTriggersOfJob(SyncScheduler.LongTermJob).Result.Single();
                // The expected default long-term run is 03:15:00 each day.
                Assert.Equal("0 15 3 ? * *", longTrigger.CronExpressionString);
            }
            finally
            {
                // The scheduler was never started, so there are no jobs to wait for.
                scheduler.Shutdown(false).Wait();
                settings.ShortInterval = shortInterval;
                settings.LongInterval = longInterval;
            }
        }

        /// <summary>
        /// The program as the README starts it: --console --settings FILE; it runs its first jobs and stops when its
        /// input ends.
        /// </summary>
        [Fact]
        public void TheProgramStartsInTheConsoleAndStopsAtTheEndOfItsInput()
        {
            // The service executable is expected next to the test assembly.
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zeiterfassung.SyncService.exe");
            // The quoted paths allow spaces; the settings file is the one the fixture saved, so
            // the service uses the same databases, mail sink and import folder.
            var start = new ProcessStartInfo("mono", "\"" + exe + "\" --console --settings \"" + _fixture.SettingsFile + "\"")
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            // The output handlers run on other threads, so every access to this buffer takes its
            // lock.
            var output = new StringBuilder();
            using (Process process = Process.Start(start))
            {
                process.OutputDataReceived += (s, e) => { lock (output) output.AppendLine(e.Data); };
                process.ErrorDataReceived += (s, e) => { lock (output) output.AppendLine(e.Data); };
                // Both streams are read asynchronously so that a full pipe cannot block the child
                // process.
                process.BeginOutputReadLine();
                process.BeginErrorReadLine();

                DateTime end = DateTime.Now.AddSeconds(60);
                // Polls every 200 ms until the ERP job's log line appears, the process exits, or
                // 60 seconds have passed.
                while (!Seen(output, "WawiSynchronisation executed.") && !process.HasExited && DateTime.Now < end)
                    System.Threading.Thread.Sleep(200);
                // Closing standard input ends the service's input, which the test expects to stop
                // it.
                process.StandardInput.Close();
                Assert.True(process.WaitForExit(60000), "the service did not stop:\n" + output);
                // After the timed wait, the parameterless WaitForExit also waits for the
                // asynchronous output handlers to finish, so the buffer is complete before it is
                // checked.
                process.WaitForExit();
                // The captured output is included in the message so a failure shows what the
                // service printed.
                Assert.True(process.ExitCode == 0, "exit code " + process.ExitCode + ":\n" + output);
            }
            string log = output.ToString();
            Assert.Contains("Zeiterfassung Sync-Dienst gestartet.", log);
            Assert.Contains("#### MessageHandlerShortTerm executed.", log);
            Assert.Contains("WawiSynchronisation executed.", log);
            Assert.Contains("Zeiterfassung Sync-Dienst beendet.", log);
        }

        /// <summary>
        /// Takes the same lock as the output handlers so it never reads the buffer while a line is
        /// being appended.
        /// </summary>
        private static bool Seen(StringBuilder output, string text)
        {
            lock (output)
                return output.ToString().Contains(text);
        }
    }
}
