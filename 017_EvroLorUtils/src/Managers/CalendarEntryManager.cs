/*
 * Writes the second to fifth deputies of a saved calendar entry to its CalendarEntry row in one
 * Db.Execute call, with DeputyId turning each absent deputy into NULL.
 */
using System.Data;

namespace EvroLor.Utils.Data.BL
{
    public static class CalendarEntryManager
    {
        /// <summary>
        /// Stores the second to fifth deputy of a saved entry (columns deputy2Id..deputy5Id; no
        /// deputy is stored as NULL).
        /// </summary>
        public static void SaveOtherDeputys(CalendarEntry calEntry)
        {
            // An entry with ID 0 has no row yet, so nothing is written.
            if (calEntry == null || calEntry.ID == 0)
                return;

            Db.Execute(
                "UPDATE CalendarEntry SET deputy2Id = @deputy2, deputy3Id = @deputy3, deputy4Id = @deputy4, deputy5Id = @deputy5 " +
                "WHERE calendarEntryID = @calendarEntryID",
                Db.Param("@deputy2", SqlDbType.BigInt, DeputyId(calEntry.Deputy2)),
                Db.Param("@deputy3", SqlDbType.BigInt, DeputyId(calEntry.Deputy3)),
                Db.Param("@deputy4", SqlDbType.BigInt, DeputyId(calEntry.Deputy4)),
                Db.Param("@deputy5", SqlDbType.BigInt, DeputyId(calEntry.Deputy5)),
                Db.Param("@calendarEntryID", SqlDbType.BigInt, (long)calEntry.ID));
        }

        private static object DeputyId(AbsenceUser deputy)
        {
            // A deputy with ID 0 counts as none; Db.Param turns this null into DBNull.
            if (deputy == null || deputy.ID == 0)
                return null;
            // Cast to long to match the BigInt parameter.
            return (long)deputy.ID;
        }
    }
}
