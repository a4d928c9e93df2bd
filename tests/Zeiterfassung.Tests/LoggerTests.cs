/*
 * Tests the file logger and its static rescue variant: each log type writes to its own daily file,
 * each call decides whether a line is stamped, several values are joined into one line, and a
 * write into a missing folder fails quietly. Each test gets its own temporary folder, which
 * Dispose removes again.
 */
using System;
using System.IO;
using EvroLor.DataManagement;
using Xunit;

namespace Zeiterfassung.Tests
{
    public class LoggerTests : IDisposable
    {
        private readonly string _dir;

        public LoggerTests()
        {
            _dir = Path.Combine(Path.GetTempPath(), "LoggerTests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_dir);
        }

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// The file name each test expects: an underscore, the type's name, -log-, today's date and
        /// .txt.
        /// </summary>
        private static string FileName(SimpleLogType type)
        {
            return "_" + type + "-log-" + DateTime.Now.ToString("yyyy-MM-dd") + ".txt";
        }

        /// <summary>
        /// Pattern of the stamp that precedes a stamped line: hours, minutes, seconds, six fraction
        /// digits and a colon.
        /// </summary>
        private const string Stamp = @"\d\d:\d\d:\d\d\.\d{6}:";

        [Fact]
        public void WriteEntryAppendsLinesToTheDailyFileOfItsType()
        {
            var log = new SimpleLogger(_dir);
            Assert.False(log.LogFileExists(SimpleLogType.ERR));

            log.WriteEntry(SimpleLogType.ERR, "first");
            // False writes the text without the stamp.
            log.WriteEntry(SimpleLogType.ERR, "second", false);

            Assert.True(log.LogFileExists(SimpleLogType.ERR));
            Assert.False(log.LogFileExists(SimpleLogType.TRACE));
            string[] lines = File.ReadAllLines(Path.Combine(_dir, FileName(SimpleLogType.ERR)));
            Assert.Equal(2, lines.Length);
            Assert.Matches("^" + Stamp + "first$", lines[0]);
            Assert.Equal("second", lines[1]);
        }

        [Fact]
        public void TraceAndErrorAreStampedInfoIsNot()
        {
            var log = new SimpleLogger(_dir);
            log.Trace("t");
            log.Error("e");
            log.Info("i");

            Assert.Matches("^" + Stamp + "t$", File.ReadAllLines(Path.Combine(_dir, FileName(SimpleLogType.TRACE)))[0]);
            Assert.Matches("^" + Stamp + "e$", File.ReadAllLines(Path.Combine(_dir, FileName(SimpleLogType.ERR)))[0]);
            Assert.Equal(new[] { "i" }, File.ReadAllLines(Path.Combine(_dir, FileName(SimpleLogType.INFO))));
        }

        [Fact]
        public void WriteEntriesJoinsValuesWithTrailingSeparators()
        {
            var log = new SimpleLogger(_dir);
            // Each value is followed by a semicolon and null becomes empty, so 1, null, "a" gives
            // 1;;a; and no values leave only the stamp.
            log.WriteEntries(SimpleLogType.INFO, 1, null, "a");
            log.WriteEntries(SimpleLogType.INFO);

            string[] lines = File.ReadAllLines(Path.Combine(_dir, FileName(SimpleLogType.INFO)));
            Assert.Matches("^" + Stamp + "1;;a;$", lines[0]);
            Assert.Matches("^" + Stamp + "$", lines[1]);
            Assert.Equal("1;;a;", log.GetMsg(1, null, "a"));
            Assert.Equal(string.Empty, log.GetMsg());
        }

        [Fact]
        public void WriteEntryToAMissingFolderIsSwallowed()
        {
            var log = new SimpleLogger(Path.Combine(_dir, "missing"));
            // No exception reaches the caller and the folder is not created, so no file exists
            // afterwards.
            log.WriteEntry(SimpleLogType.ERR, "lost");

            Assert.False(log.LogFileExists(SimpleLogType.ERR));
        }

        [Fact]
        public void RescueLoggerWritesBesideTheAssemblyAndIgnoresTraceErrorInfo()
        {
            string dir = Path.GetDirectoryName(typeof(RescueLogger).Assembly.Location);
            string file = Path.Combine(dir, FileName(SimpleLogType.ERR));
            // The rescue file beside the assembly is shared and not deleted by the test, so a
            // fresh marker picks out this run's line.
            string marker = Guid.NewGuid().ToString("N");

            RescueLogger.WriteEntries(SimpleLogType.ERR, marker, 42);
            // Error on the rescue logger writes nothing, so the marked text must be absent from
            // the file.
            RescueLogger.Error(marker + "-ignored");

            string text = File.ReadAllText(file);
            Assert.Matches(Stamp + marker + ";42;", text);
            Assert.DoesNotContain(marker + "-ignored", text);
        }
    }
}
