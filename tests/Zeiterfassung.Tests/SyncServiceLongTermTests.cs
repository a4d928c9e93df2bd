using System;
using System.IO;
using Xunit;
using Zeiterfassung.SyncService.Jobs;

namespace Zeiterfassung.Tests
{
    /// <summary>S3: the long-term job imports the stamp files of ImportDir and books them.</summary>
    [Collection("SyncService")]
    public class SyncServiceLongTermTests
    {
        private readonly SyncServiceFixture _fixture;

        public SyncServiceLongTermTests(SyncServiceFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void AStampFileIsImportedAndBooked()
        {
            DateTime day = DateTime.Today.AddDays(-5);
            string file = Path.Combine(_fixture.ImportDir, "terminal-" + Guid.NewGuid().ToString("N") + ".csv");
            File.WriteAllLines(file, new[]
            {
                _fixture.EmployeeId + ";" + day.AddHours(8).ToString("yyyy-MM-ddTHH:mm:ss") + ";KOMMEN",
                _fixture.EmployeeId + ";" + day.AddHours(16.5).ToString("yyyy-MM-ddTHH:mm:ss") + ";GEHEN",
            });

            new MessageHandlerLongTerm().Execute(null);

            Assert.Equal(1, Stamps(day.AddHours(8), true));
            Assert.Equal(1, Stamps(day.AddHours(16.5), false));
            Assert.False(File.Exists(file));
            Assert.Single(Directory.GetFiles(_fixture.ImportDir, Path.GetFileName(file) + ".*.done"));
        }

        /// <summary>
        /// The stamps of the employee at that time. A stamp is stored a fraction of a millisecond off its time
        /// (TimeTableEntryRequest.DBTimeStamp: check-ins a little before, check-outs a little after), so that stamps of
        /// the same second sort by kind.
        /// </summary>
        internal int Stamps(DateTime time, bool isStart)
        {
            return Convert.ToInt32(_fixture.Scalar("UM4", "SELECT COUNT(*) FROM TimeTable WHERE userID = @USER AND timeStamp > @FROM AND timeStamp < @TO AND isStart = @START AND isDeleted = 0",
                ("@USER", _fixture.EmployeeId), ("@FROM", new DateTimeOffset(time.AddMilliseconds(-1))), ("@TO", new DateTimeOffset(time.AddMilliseconds(1))), ("@START", isStart)));
        }
    }
}
