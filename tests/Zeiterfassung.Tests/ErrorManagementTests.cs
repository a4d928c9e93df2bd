/*
 * Tests ErrorManager's handling options and the StopWatch and LogWatch timers. With the MessageBox
 * option, Handle shows a modal FormError. A WinForms timer started before Handle ticks inside the
 * modal loop, clicks the dialog's buttons by reflection and reads back texts and visibility.
 * RecordEvents notes which manager events fired. The timer tests sleep between readings and check
 * the spans measured as well as the exceptions thrown for readings and stops out of turn.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using EvroLor.ErrorManagement;
using EvroLor.ErrorManagement.Profiling;
using Xunit;

namespace Zeiterfassung.Tests
{
    public class ErrorManagementTests
    {
        // The test project has no System.Windows.Forms reference, so the dialog is driven through
        // reflection: a WinForms timer ticks inside the modal loop of ShowDialog.
        private static readonly Assembly WinForms = Assembly.Load("System.Windows.Forms, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089");

        private static List<FormError> OpenDialogs()
        {
            // OpenForms is static, hence the null target; only forms of type FormError are kept.
            object openForms = WinForms.GetType("System.Windows.Forms.Application").GetProperty("OpenForms").GetValue(null);
            return ((IEnumerable)openForms).OfType<FormError>().ToList();
        }

        /// <summary>
        /// Runs onDialog once on the open FormError from within its modal loop; a dialog still open
        /// five seconds later is closed, so a broken button fails the test instead of blocking it.
        /// </summary>
        private static IDisposable DriveDialog(Action<FormError> onDialog)
        {
            Type timerType = WinForms.GetType("System.Windows.Forms.Timer");
            object timer = Activator.CreateInstance(timerType);
            // Ticks every 50 ms; done makes onDialog run once, and later ticks only close a dialog
            // still open after the limit.
            timerType.GetProperty("Interval").SetValue(timer, 50);
            DateTime started = DateTime.Now;
            bool done = false;
            EventHandler tick = delegate
            {
                List<FormError> open = OpenDialogs();
                // No dialog open yet, or already closed: nothing to do on this tick.
                if (open.Count == 0)
                    return;
                FormError form = open[0];
                if (!done)
                {
                    done = true;
                    onDialog(form);
                }
                else if (DateTime.Now - started > TimeSpan.FromSeconds(5))
                    Call(form, "Close");
            };
            timerType.GetEvent("Tick").AddEventHandler(timer, tick);
            Call(timer, "Start");
            // Disposing the returned timer at the end of the using block stops its ticks once
            // Handle has returned.
            return (IDisposable)timer;
        }

        private static object Call(object target, string method)
        {
            // Type.EmptyTypes selects the public overload without parameters.
            return target.GetType().GetMethod(method, Type.EmptyTypes).Invoke(target, null);
        }

        private static object Get(object target, string property)
        {
            return target.GetType().GetProperty(property).GetValue(target);
        }

        /// <summary>A designer field of the dialog, e.g. "btnContinue".</summary>
        private static object Field(FormError form, string name)
        {
            // The dialog's controls are private instance fields, so NonPublic and Instance are
            // both needed.
            return typeof(FormError).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        private static void Click(FormError form, string button)
        {
            Call(Field(form, button), "PerformClick");
        }

        private static List<string> RecordEvents(ErrorManager manager)
        {
            var raised = new List<string>();
            // Each event appends its name, so the list shows which events fired and in what order.
            manager.ContinueProcess += () => raised.Add("Continue");
            manager.TerminateProcess += () => raised.Add("Terminate");
            manager.SendMailMessage += () => raised.Add("SendMail");
            return raised;
        }

        [Theory]
        [InlineData("btnContinue", "Continue")]
        [InlineData("btnClose", "Terminate")]
        [InlineData("btnSend", "SendMail")]
        public void MessageBoxButtonRaisesItsEventAndClosesTheDialog(string button, string expected)
        {
            var manager = new ErrorManager(HandlingOption.MessageBox);
            List<string> raised = RecordEvents(manager);

            // Handle blocks in the modal dialog until the driven click closes it; afterwards
            // exactly the button's event has fired and no FormError is left open.
            using (DriveDialog(f => Click(f, button)))
                manager.Handle("Saving failed", new Exception("disk full"));

            Assert.Equal(new[] { expected }, raised);
            Assert.Empty(OpenDialogs());
        }

        [Fact]
        public void MessageBoxShowsTheActionAndTheExceptionDetailsOnRequest()
        {
            var manager = new ErrorManager(HandlingOption.MessageBox);
            var error = new Exception("disk full");
            // An Exception.Data entry, expected in the details as its key padded to 30 characters
            // followed by its value.
            error.Data["File"] = "times.db";
            string message = null, details = null;
            bool hiddenAtFirst = false, shownAfterClick = false;

            using (DriveDialog(f =>
            {
                message = (string)Get(Field(f, "lblMessage"), "Text");
                object txtDetails = Field(f, "txtDetails");
                // The details box starts hidden and shows after btnDetails; its text is the
                // message, a blank line, then one line per Data entry.
                hiddenAtFirst = !(bool)Get(txtDetails, "Visible");
                Click(f, "btnDetails");
                shownAfterClick = (bool)Get(txtDetails, "Visible");
                details = (string)Get(txtDetails, "Text");
                Click(f, "btnContinue");
            }))
                manager.Handle("Saving failed", error);

            Assert.Equal("Saving failed", message);
            Assert.True(hiddenAtFirst);
            Assert.True(shownAfterClick);
            string nl = Environment.NewLine;
            Assert.Equal("disk full" + nl + nl + "File:".PadRight(30) + "times.db" + nl, details);
        }

        [Fact]
        public void MessageBoxWithoutExceptionOffersOnlyOk()
        {
            var manager = new ErrorManager(HandlingOption.MessageBox);
            List<string> raised = RecordEvents(manager);
            string okText = null;
            bool othersHidden = false;

            using (DriveDialog(f =>
            {
                // Without an exception only the continue button shows, labelled OK, and clicking
                // it still raises ContinueProcess.
                okText = (string)Get(Field(f, "btnContinue"), "Text");
                othersHidden = new[] { "btnClose", "btnSend", "btnDetails" }.All(n => !(bool)Get(Field(f, n), "Visible"));
                Click(f, "btnContinue");
            }))
                manager.Handle("Saved", null);

            Assert.Equal("OK", okText);
            Assert.True(othersHidden);
            Assert.Equal(new[] { "Continue" }, raised);
        }

        [Fact]
        public void LogOptionShowsNoDialogAndRaisesNoEvent()
        {
            var manager = new ErrorManager(HandlingOption.Log);
            List<string> raised = RecordEvents(manager);
            bool shown = false;

            // The Log option opens no dialog, so the tick never finds one and onDialog never runs.
            using (DriveDialog(f => { shown = true; Click(f, "btnContinue"); }))
                manager.Handle("Saving failed", new Exception("disk full"));

            Assert.False(shown);
            Assert.Empty(raised);
        }

        private static double SectionTime(string result, string section)
        {
            // Matches a line such as 'load' \t 61.2 ms followed by \n and returns the number; if
            // the section is missing, the whole result is shown in the failure.
            Match m = Regex.Match(result, "'" + section + "' \t (\\S+) ms\n");
            Assert.True(m.Success, result);
            return double.Parse(m.Groups[1].Value);
        }

        [Fact]
        public void StopWatchAndLogWatchMeasureFromStartToStopAndAddTheirSections()
        {
            // Mono's Thread.Sleep counts whole milliseconds of another clock than DateTime.Now, so it may end up to
            // 1 ms early by the watches' clock: each sleep is 1 ms longer than the least time checked for it.
            var watch = new StopWatch(true);
            Thread.Sleep(31);
            watch.StopLapTime();
            // After the first lap, lap time and lap-to-lap are equal because no earlier lap
            // exists.
            Assert.Equal(watch.LapTimeSpan, watch.LapToLapTimeSpan);
            TimeSpan firstLap = watch.LapTimeSpan;
            Thread.Sleep(61);
            watch.StopLapTime();
            Assert.True(watch.Started);
            Assert.True(watch.LapToLapTimeSpan >= TimeSpan.FromMilliseconds(60));
            // Lap time counts from Start and lap-to-lap from the previous lap, so the first lap
            // plus the second span equals the current lap time.
            Assert.Equal(firstLap + watch.LapToLapTimeSpan, watch.LapTimeSpan);
            Assert.Equal(watch.LapTimeSpan.Ticks, watch.LapTime.Ticks);
            watch.Stop();
            // Spans of at least 30 and 60 ms give at least 90 ms in total, which equals StopTime
            // minus StartTime.
            Assert.True(watch.TotalMilliSeconds >= 90);
            Assert.Equal((watch.StopTime - watch.StartTime).TotalMilliseconds, watch.TotalMilliSeconds);

            Assert.True(watch.TimeElapsed);
            // With ElapseTime an hour ahead, TimeElapsed is false.
            watch.ElapseTime = DateTime.Now.AddHours(1);
            Assert.False(watch.TimeElapsed);

            // A LogWatch that measured nothing reports only the header, the extra info and a total
            // of 0 ms.
            Assert.Equal(
                "LogWatch:\nAdditional Info:run 1\nElapsed time for each section (measured times in milliseconds):\nTotal time measured: \t 0 ms\n",
                new LogWatch().GetResult("run 1"));
            var log = new LogWatch();
            // Stop("load") and then Measure("load") add to one section, so 'load' appears once
            // with at least 30 + 30 = 60 ms; Measure("save") covers the last sleep, at least 30
            // ms.
            log.Start();
            Thread.Sleep(31);
            log.Stop("load");
            log.Start();
            Thread.Sleep(31);
            log.Measure("load");
            Thread.Sleep(31);
            log.Measure("save");
            string result = log.GetResult("run 1");
            Assert.Single(Regex.Matches(result, "'load'").Cast<Match>());
            Assert.True(SectionTime(result, "load") >= 60);
            Assert.True(SectionTime(result, "save") >= 30);
            Match total = Regex.Match(result, "Total time measured: \t (\\S+) ms\n$");
            // The total equals the sum of the two sections to six decimal places.
            Assert.Equal(SectionTime(result, "load") + SectionTime(result, "save"), double.Parse(total.Groups[1].Value), 6);
        }

        [Fact]
        public void StopWatchAndLogWatchRefuseReadingsAndStopsOutOfTurn()
        {
            // Every reading that the checks below expect to throw until the watch has been
            // stopped.
            var getters = new List<Func<StopWatch, object>>
            {
                w => w.TotalTime, w => w.TotalTicks, w => w.TotalMilliSeconds, w => w.TotalSeconds,
                w => w.TotalMinutes, w => w.TotalHours, w => w.TotalDays, w => w.TotalTimeSpan, w => w.StopTime
            };
            var watch = new StopWatch();
            // A new watch has no start time, refuses Stop and StopLapTime, and gives no totals.
            Assert.Throws<Exception>(() => watch.StartTime);
            Assert.Throws<Exception>(() => watch.Stop());
            Assert.Throws<Exception>(() => watch.StopLapTime());
            foreach (var get in getters)
                Assert.Throws<Exception>(() => get(watch));

            // While running, lap readings throw before the first StopLapTime and all totals throw.
            watch.Start();
            Assert.Throws<Exception>(() => watch.LapTimeSpan);
            Assert.Throws<Exception>(() => watch.LapToLapTimeSpan);
            foreach (var get in getters)
                Assert.Throws<Exception>(() => get(watch));

            // Once stopped, every total can be read, but a second Stop or a lap stop throws.
            watch.Stop();
            foreach (var get in getters)
                get(watch);
            Assert.Throws<Exception>(() => watch.Stop());
            Assert.Throws<Exception>(() => watch.StopLapTime());

            watch.Start();
            // Restarted after a stop, LapTime throws and the totals throw again until the next
            // Stop.
            Assert.Throws<Exception>(() => watch.LapTime);
            foreach (var get in getters)
                Assert.Throws<Exception>(() => get(watch));

            var log = new LogWatch();
            // A LogWatch that was never started refuses both Stop and Measure.
            Assert.Throws<Exception>(() => log.Stop("load"));
            Assert.Throws<Exception>(() => log.Measure("load"));
        }
    }
}
