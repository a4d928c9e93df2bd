/*
 * Tests that the ERP job syncs in both directions across three runs against the fixture's UM4 and
 * WAWI databases. The first run imports the seeded ERP customers and articles. The stamps inserted
 * next give a billing row that the second run exports. After the ERP side is marked billed, the
 * third run brings that state back. Each step depends on the rows the earlier runs wrote.
 */
using System;
using Xunit;
using Zeiterfassung.SyncService.Jobs;

namespace Zeiterfassung.Tests
{
    /// <summary>The ERP job brings customers and articles in, billing rows out and the billed state back.</summary>
    [Collection("SyncService")]
    public class SyncServiceWawiTests
    {
        private readonly SyncServiceFixture _fixture;

        public SyncServiceWawiTests(SyncServiceFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void CustomersAndArticlesComeInAndABilledRowComesBack()
        {
            new WawiSynchronisation().Execute(null);

            // The ERP rows marked for the time tracking arrive, the others do not.
            Assert.Equal("Muster Maschinenbau GmbH", _fixture.Scalar("UM4", "SELECT bezeichnung FROM TimeKunde WHERE wawiID = @ID AND aktiv = 1", ("@ID", 10001L)));
            // This ERP customer is expected to stay out, unlike 10001.
            Assert.Null(_fixture.Scalar("UM4", "SELECT bezeichnung FROM TimeKunde WHERE wawiID = @ID", ("@ID", 10003L)));
            Assert.Equal("DL-100", _fixture.Scalar("UM4", "SELECT artikelnummer FROM TimeTableType WHERE wawiID = @ID AND isWawiImported = 1 AND isEnabled = 1", ("@ID", 20001L)));
            Assert.Null(_fixture.Scalar("UM4", "SELECT artikelnummer FROM TimeTableType WHERE wawiID = @ID", ("@ID", 20003L)));

            // A booking of the employee for that customer and article: start and end stamp.
            long kunde = Convert.ToInt64(_fixture.Scalar("UM4", "SELECT id FROM TimeKunde WHERE wawiID = @ID", ("@ID", 10001L)));
            // The local type id of the imported article, used as timeTableTypeID of the stamps.
            int artikel = Convert.ToInt32(_fixture.Scalar("UM4", "SELECT timeTableTypeID FROM TimeTableType WHERE wawiID = @ID", ("@ID", 20001L)));
            // Nine o'clock two days ago; with the end stamp two hours later this is a 2-hour
            // booking.
            DateTimeOffset von = new DateTimeOffset(DateTime.Today.AddDays(-2).AddHours(9));
            InsertStamp(kunde, artikel, von, true);
            InsertStamp(kunde, artikel, von.AddHours(2), false);

            // The second run turns the start and end stamp into a TimeAbrechnung row and exports
            // it.
            new WawiSynchronisation().Execute(null);

            // The billing row went out to the ERP database.
            long zeId = Convert.ToInt64(_fixture.Scalar("UM4", "SELECT id FROM TimeAbrechnung WHERE userId = @USER AND kundeId = @KUNDE AND exportiert = 1",
                ("@USER", _fixture.EmployeeId), ("@KUNDE", kunde)));
            // The duration is exported as TimeSpan ticks: 2 h = 7,200 s × 10,000,000 =
            // 72,000,000,000.
            Assert.Equal(TimeSpan.FromHours(2).Ticks, Convert.ToInt64(_fixture.Scalar("WAWI", "SELECT dauer FROM WaWi_TimeAbrechnung WHERE timeAbrechnungId = @ID", ("@ID", zeId))));
            // The export carries the ERP customer id, not the local TimeKunde id.
            Assert.Equal(10001L, Convert.ToInt64(_fixture.Scalar("WAWI", "SELECT wawiIdKunde FROM WaWi_TimeAbrechnung WHERE timeAbrechnungId = @ID", ("@ID", zeId))));

            // The ERP bills it; the next run brings that back.
            _fixture.Scalar("WAWI", "UPDATE WaWi_TimeAbrechnung SET abgerechnet = 1, abgerechnetDatum = @DATUM WHERE timeAbrechnungId = @ID", ("@DATUM", DateTime.Today), ("@ID", zeId));
            // The third run reads the billed state from the ERP row.
            new WawiSynchronisation().Execute(null);

            // The billed flag arrives in UM4, and the ERP row is marked as synced back.
            Assert.True(Convert.ToBoolean(_fixture.Scalar("UM4", "SELECT abgerechnet FROM TimeAbrechnung WHERE id = @ID", ("@ID", zeId))));
            Assert.True(Convert.ToBoolean(_fixture.Scalar("WAWI", "SELECT abgerechnetSync FROM WaWi_TimeAbrechnung WHERE timeAbrechnungId = @ID", ("@ID", zeId))));
        }

        private void InsertStamp(long kunde, int artikel, DateTimeOffset time, bool isStart)
        {
            // Writes the stamp straight into TimeTable with projectID 0 and an empty comment,
            // bypassing the facade.
            _fixture.Scalar("UM4", "INSERT INTO TimeTable (userID, timeStamp, timeTableTypeID, projectID, isStart, kundeId, comment) VALUES (@USER, @TIME, @TYPE, 0, @START, @KUNDE, '')",
                ("@USER", _fixture.EmployeeId), ("@TIME", time), ("@TYPE", artikel), ("@START", isStart), ("@KUNDE", kunde));
        }
    }
}
