/*
 * Reads per-weekday working time settings from the UserWorkDay table and writes the overtime flag
 * on TimeTable rows. Both readers open a new SqlConnection for each call and use the long
 * MyCommandTimeout. They log any failure and rethrow it as the Zeiterfassung SystemException, and
 * they close the connection in finally. The per-user-and-weekday lookup goes through DBCache, so
 * only its first call for a key hits the database.
 */
using System;
using System.Collections.Generic;
using EvroLor.Utils;
using System.Data.SqlClient;
using System.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Database
{
    public class ArbeitstagDB : BaseDB
    {
        /// <summary>
        /// Returns only context 0 rows that are active and not deleted, newest gueltigVon first. In
        /// SQL Server's descending order, rows whose gueltigVon is NULL come last.
        /// </summary>
        const string SQL_SELECT_EINEN_ARBEITSTAG = "SELECT id, workTime, gueltigVon, prozentual, abzugProzent " + "FROM UserWorkDay " + "WHERE userID = @USERID" + " AND weekDayID = @WEEKDAYID" + " AND geloescht = @GELOESCHT" + " AND aktiv = @AKTIV" +" AND contextTyp = 0" + " ORDER BY gueltigVon DESC";
        /// <summary>
        /// Context 9 rows hold the maximum working time, one value for each weekday row.
        /// </summary>
        const string SQL_SELECT_ALL_MAX_ARBEITS_ZEIT_FOR_USER = "SELECT id, weekDayID, workTime " +
        " FROM UserWorkDay WHERE userID = @USERID AND geloescht = 0 AND aktiv = 1 AND contextTyp = 9"; //Context =  9 ist maximale Arbeitszeit

        /// <summary>
        /// No cache is used here. A user without context 9 rows gets an empty list.
        /// </summary>
        public static List<KeyValuePair<WorkWeekDay, double>> GetMaxArbeitsZeit(UInt64 userId)
        {
            List<KeyValuePair<WorkWeekDay, double>> arbeitszeitDefinitionen = new List<KeyValuePair<WorkWeekDay, double>>();
            SqlCommand command = new SqlCommand();
            command.CommandTimeout = BaseDB.MyCommandTimeout; //standard für sql-comannds ist 30 sekunden, das ist zu kurz für die abfragen
            SqlConnection sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {

                command.Connection = sqlConn;
                command.CommandText = SQL_SELECT_ALL_MAX_ARBEITS_ZEIT_FOR_USER;
                command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = userId;

                sqlConn.Open();

                SqlDataReader reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // weekDayID is read as a byte (tinyint) before the enum cast. workTime is
                        // divided by 60.0, so a stored 450 becomes 7.5.
                        arbeitszeitDefinitionen.Add(new KeyValuePair<WorkWeekDay, double>((WorkWeekDay)(byte)reader["weekDayID"], (((int)reader["workTime"]) / 60.0)));
                    }

                }
            }
            catch (System.Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDb-getMaxArbeitsZeit", ex);
            }
            finally
            {
                sqlConn.Close();
            }
            return arbeitszeitDefinitionen;
        }
        /// <summary>
        /// The cache key joins user ID and the numeric weekday, for example user 42 and weekday 3
        /// give "42_3". Callers receive the cached list instance itself, so changing it changes the
        /// cache.
        /// </summary>
        public static List<ArbeitszeitDefinition> ErmittleArbeitszeitDefinitionFuerTagUndMitarbeiter(UInt64 userId, WorkWeekDay workWeekDay)
        {
            List<ArbeitszeitDefinition> arbeitszeitDefinitionen = null;
            string key = userId.ToString() + "_" + ((int)workWeekDay).ToString();
            bool inhasholrte = DBCache.Instance.AZDefinitionenDerWochentage.TryGetValue(key, out arbeitszeitDefinitionen);
            if (inhasholrte == false)
            {
                arbeitszeitDefinitionen = new List<ArbeitszeitDefinition>();
                SqlCommand command = new SqlCommand();
                command.CommandTimeout = BaseDB.MyCommandTimeout; //standard für sql-comannds ist 30 sekunden, das ist zu kurz für die abfragen
                SqlConnection sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
                try
                {

                    command.Connection = sqlConn;
                    command.CommandText = SQL_SELECT_EINEN_ARBEITSTAG;
                    command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = userId;
                    command.Parameters.Add("@WEEKDAYID", SqlDbType.TinyInt).Value = (byte)workWeekDay;
                    command.Parameters.Add("@GELOESCHT", SqlDbType.Bit).Value = false;
                    command.Parameters.Add("@AKTIV", SqlDbType.Bit).Value = true;

                    sqlConn.Open();

                    SqlDataReader reader = command.ExecuteReader();
                    if (reader.HasRows)
                    {
                        while (reader.Read())
                        {
                            ArbeitszeitDefinition arbeitszeitDefinition = new ArbeitszeitDefinition();
                            // The id column is read as long and then reinterpreted as UInt64.
                            arbeitszeitDefinition.Id = (UInt64)(long)reader["id"];
                            arbeitszeitDefinition.WorkTime = (((int)reader["workTime"]) / 60.0);
                            if (reader["gueltigVon"] != System.DBNull.Value)
                            {
                                // ValidFrom stays at its default when gueltigVon is NULL. The
                                // column is read as DateTimeOffset and stored without its offset.
                                arbeitszeitDefinition.ValidFrom = ((DateTimeOffset)(reader["gueltigVon"])).DateTime;
                            }
                            arbeitszeitDefinition.Prozentual = (double)reader["prozentual"];
                            arbeitszeitDefinition.AbzugProzent = (int)reader["abzugProzent"];
                            arbeitszeitDefinition.WeekDay = workWeekDay;
                            arbeitszeitDefinitionen.Add(arbeitszeitDefinition);

                        }

                    }
                }
                catch (System.Exception ex)
                {
                    AppLogManager.Error(ex);
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDb-ErmittleEinenArbeitstag", ex);
                }
                finally
                {
                    sqlConn.Close();
                }
                // Empty results are cached too, so a user with no definition for a weekday is not
                // queried again. If a failed query threw above, nothing is cached. If another
                // caller added the same key in the meantime, Add throws; that error is only logged
                // and the freshly read list is still returned.
                try
                {
                    DBCache.Instance.AZDefinitionenDerWochentage.Add(key, arbeitszeitDefinitionen);
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                }
            }
            return arbeitszeitDefinitionen;
        }
        /// <summary>
        /// A null isMehrArtbeit writes SQL NULL into isMehrArtbeit instead of false.
        /// </summary>
        public static void SetMehrArbeit(long timeStampId, bool? isMehrArtbeit)
        {
            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();

                string sql = "UPDATE [TimeTable] SET [isMehrArtbeit] = @MEHR_ARBEIOT WHERE [timestampID] = @TIME_STAMP_ID";
                TimeZoneInfo.ClearCachedData();
                var dateTimeNow = DateTimeUtil.GetCurrentTime();
                SqlCommand cmd = new SqlCommand(sql, conn);
                
                cmd.CommandTimeout = BaseDB.MyCommandTimeout; //standard für sql-comannds ist 30 sekunden, das ist zu kurz für die abfragen
                cmd.Parameters.Add(new SqlParameter("TIME_STAMP_ID", SqlDbType.BigInt) { Value = timeStampId });
                if (isMehrArtbeit.HasValue)
                {
                    cmd.Parameters.Add(new SqlParameter("MEHR_ARBEIOT", SqlDbType.Bit) { Value = isMehrArtbeit.Value });
                }
                else
                {
                    cmd.Parameters.Add(new SqlParameter("MEHR_ARBEIOT", SqlDbType.Bit) { Value = System.DBNull.Value });                    
                }

                // Prepare works here because both parameters already have an explicit SqlDbType.
                cmd.Prepare();
                try
                {
                    cmd.ExecuteNonQuery();
                }
                catch (SqlException ex)
                {
                    //Fehler an Aufrufer zurück werfen
                    throw ex;
                }
                finally
                {
                    conn.Close();
                }
            }
        }
    }
}
