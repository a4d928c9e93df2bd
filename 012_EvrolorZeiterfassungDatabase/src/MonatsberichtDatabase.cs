/*
 * Reads a user's time stamps from the TimeTable table, each joined with its TimeTableProject row,
 * and turns each row into a ZeiterfassungZeitstempel holding a nested TimeTableProject. One method
 * returns the non-deleted stamps inside a closed time window. The other returns the stamps that
 * follow the window's end, up to the first check-in start. Both open their own SqlConnection from
 * the connection string held by SingletoneDBConnection and map columns by name. On any failure
 * they log through AppLogManager and rethrow wrapped in SystemException, and they close the
 * connection in finally.
 */
using System;
using System.Collections.Generic;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using System.Data.SqlClient;
using System.Data;
using EvroLor.Utils.Data;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;

namespace Evrolor.Zeiterfassung.Database
{
    public class MonatsberichtDatabase : BaseDB
    {
        private static string SQL_SELECT_ZEITSTEMPEL_DES_USERS_IM_ZEITRAUM =
                "SELECT " +
                "timestampID, " +
                "timeTableTypeID, " +
                "timeStamp, " +
                "isStart, " +
                "isDeleted, " +
                "manuallySetBy, " +
                "manuallySetDate, " +
                "comment, " +
                "autoWorktime, " +
                "projectID, " +
                "isMehrArtbeit, " +
                "ttp.[timeTableProjectID] AS project_timeTableProjectID, " +
                "ttp.[isAbsence] AS project_isAbsence, " +
                "ttp.[isOutOfOffice] AS project_isOutOfOffice, " +
                "ttp.[isEnabled] AS project_isEnabled, " +
                "ttp.[isVisible] AS project_isVisible, " +
                "ttp.[isCustom] AS project_isCustom, " +
                "ttp.[timeTableProject] AS project_timeTableProject, " +
                "ttp.[timeTableProject_DE] AS project_timeTableProject_DE, " +
                "ttp.[syncExchange] AS project_syncExchange, " +
                "ttp.[sendMail] AS project_sendMail, " +
                "ttp.[foreColor] AS project_foreColor, " +
                "ttp.[backColor] AS project_backColor " +
                "FROM TimeTable INNER JOIN[TimeTableProject] AS ttp ON[TimeTable].[projectID] = ttp.[timeTableProjectID] WHERE userID = @USER_ID AND isDeleted = 0 AND (timestamp BETWEEN @VON AND @BIS) ORDER BY timeStamp";
        
        private static string SQL_SELECT_UEBERHANG_ZEITSTEMPEL_DES_USERS_IM_ZEITRAUM =
                "SELECT " +
                "timestampID, " +
                "timeTableTypeID, " +
                "timeStamp, " +
                "isStart, " +
                "isDeleted, " +
                "manuallySetBy, " +
                "manuallySetDate, " +
                "comment, " +
                "autoWorktime, " +
                "projectID, " +
                "isMehrArtbeit, " +
                "ttp.[timeTableProjectID] AS project_timeTableProjectID, " +
                "ttp.[isAbsence] AS project_isAbsence, " +
                "ttp.[isOutOfOffice] AS project_isOutOfOffice, " +
                "ttp.[isEnabled] AS project_isEnabled, " +
                "ttp.[isVisible] AS project_isVisible, " +
                "ttp.[isCustom] AS project_isCustom, " +
                "ttp.[timeTableProject] AS project_timeTableProject, " +
                "ttp.[timeTableProject_DE] AS project_timeTableProject_DE, " +
                "ttp.[syncExchange] AS project_syncExchange, " +
                "ttp.[sendMail] AS project_sendMail, " +
                "ttp.[foreColor] AS project_foreColor, " +
                "ttp.[backColor] AS project_backColor " +
                "FROM TimeTable INNER JOIN " +
                "[TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]  WHERE userID = @USER_ID AND isDeleted = 0 AND (timestamp > @BIS) ORDER BY timeStamp";

        /// <summary>
        /// Returns every non-deleted stamp of mitarbeiterId from anfangDesTages to endeDesTages
        /// inclusive, in time order. The list is empty when there are none.
        /// </summary>
        public static List<ZeiterfassungZeitstempel> getZeitstempelFuerMitarbeiterUndTag(ulong mitarbeiterId, DateTimeOffset anfangDesTages, DateTimeOffset endeDesTages)
        {
            var ergebnis = new List<ZeiterfassungZeitstempel>();
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                cmd.CommandText = MonatsberichtDatabase.SQL_SELECT_ZEITSTEMPEL_DES_USERS_IM_ZEITRAUM;
                // The ulong id is sent as BigInt and compared with userID in the WHERE clause.
                cmd.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                cmd.Parameters.Add("@VON", SqlDbType.DateTimeOffset).Value = anfangDesTages;
                cmd.Parameters.Add("@BIS", SqlDbType.DateTimeOffset).Value = endeDesTages;
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    ZeiterfassungZeitstempel zeitstempel = null;
                    while (reader.Read())
                    {
                        zeitstempel = new ZeiterfassungZeitstempel();
                        // Unboxing casts must match the column's SQL type exactly: bigint unboxes
                        // to long and int to int. A DBNull or any other type throws
                        // InvalidCastException, which the catch below wraps.
                        zeitstempel.Id = (long)reader["timestampID"];
                        // UserId comes from the argument, because the query does not select
                        // userID.
                        zeitstempel.UserId = mitarbeiterId;
                        zeitstempel.TimeTableTypeId = (int)reader["timeTableTypeID"];
                        zeitstempel.TimeStamp = (DateTimeOffset)reader["timeStamp"];
                        // The nullable project fields use "as bool?" and "as int?", which give
                        // null for DBNull, while the directly cast columns must be non-null.
                        // project_timeTableProject_DE, project_syncExchange and project_sendMail
                        // are selected but not mapped here.
                        TimeTableProject projekt = new TimeTableProject()
                        {
                            ID = (int)reader["project_timeTableProjectID"],
                            Name = (string)reader["project_timeTableProject"],
                            IsAbsence = reader["project_isAbsence"] as bool?,
                            IsOutOfOffice = reader["project_isOutOfOffice"] as bool?,
                            IsEnabled = (bool)reader["project_isEnabled"],
                            IsVisible = (bool)reader["project_isVisible"],
                            IsCustom = reader["project_isCustom"] as bool?,
                            BackColor = reader["project_backColor"] as int?,
                            ForeColor = reader["project_foreColor"] as int?
                        };
                        zeitstempel.Projekt = projekt;
                        zeitstempel.IstStart = (bool)reader["isStart"];
                        // comment passes through CheckNull with "" as the fallback before the
                        // string cast.
                        zeitstempel.Kommentar = (string)CheckNull(reader["comment"], "");
                        zeitstempel.AutoWorktime = (bool)reader["autoWorktime"];
                        zeitstempel.IsMehrMaxArtbeitZeit = reader["isMehrArtbeit"].ToBoolOrNull();

                        ergebnis.Add(zeitstempel);
                    }
                }
            }

            catch (Exception ex)
            {
                // Any failure, including a failed mapping cast, is logged and reaches callers only
                // as SystemException with the key "FehlerDbMobGet", with the original as inner
                // exception.
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbMobGet", ex);
            }

            finally
            {
                // Runs on success and on failure, so each call releases its own connection.
                conn.Close();
            }

            return ergebnis;
        }

       
        /* es werden die Zeitstempel vom vorherigen Tag zurückgeliefert,
         * von denen der Endzeitpunkt noch aussteht, bei dem ermittelten Start-Zeitpunkt wird aber von   Tagesbeginn ausgegangen
        */
        public static List<ZeiterfassungZeitstempel> getUeberhangZeitstempelFuerMitarbeiterUndTag(ulong mitarbeiterId, DateTimeOffset endeDesTages)
        {
            var ergebnis = new List<ZeiterfassungZeitstempel>();
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                cmd.CommandText = MonatsberichtDatabase.SQL_SELECT_UEBERHANG_ZEITSTEMPEL_DES_USERS_IM_ZEITRAUM;
                cmd.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                cmd.Parameters.Add("@BIS", SqlDbType.DateTimeOffset).Value = endeDesTages;
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    ZeiterfassungZeitstempel zeitstempel = null;
                    // Set to false at the first check-in start. Because reader.Read() is evaluated
                    // before this flag, the loop ends on its next check, and that start row and
                    // all later rows stay out of the result.
                    var weitergehen = true;
                    while (reader.Read() && weitergehen)
                    {
                        zeitstempel = new ZeiterfassungZeitstempel();
                        zeitstempel.Id = (long)reader["timestampID"];
                        zeitstempel.UserId = mitarbeiterId;
                        zeitstempel.TimeTableTypeId = (int)reader["timeTableTypeID"];
                        zeitstempel.TimeStamp = (DateTimeOffset)reader["timeStamp"];
                        TimeTableProject projekt = new TimeTableProject()
                        {
                            ID = (int)reader["project_timeTableProjectID"],
                            Name = (string)reader["project_timeTableProject"],
                            IsAbsence = reader["project_isAbsence"] as bool?,
                            IsOutOfOffice = reader["project_isOutOfOffice"] as bool?,
                            IsEnabled = (bool)reader["project_isEnabled"],
                            IsVisible = (bool)reader["project_isVisible"],
                            IsCustom = reader["project_isCustom"] as bool?,
                            BackColor = reader["project_backColor"] as int?,
                            ForeColor = reader["project_foreColor"] as int?
                        };
                        zeitstempel.Projekt = projekt;
                        zeitstempel.IstStart = (bool)reader["isStart"];
                        zeitstempel.Kommentar = (string)CheckNull(reader["comment"], "");
                        zeitstempel.AutoWorktime = (bool)reader["autoWorktime"];
                        zeitstempel.IsMehrMaxArtbeitZeit = reader["isMehrArtbeit"].ToBoolOrNull();

                        // neuer tag bei einer neuen Abwesenheit oder Homeoffice
                        // neuer tag bei neuem Unterbruch
                        if ((zeitstempel.TimeTableTypeId != TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE) || (zeitstempel.TimeTableTypeId == TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE && !zeitstempel.IstStart))
                        {
                            // A stamp is kept if its type is not check-in/check-out, or if it is a
                            // check-in/check-out end (IstStart false). Example: after @BIS come a
                            // check-out, an absence stamp and then a check-in start; the first two
                            // are returned and reading stops at the third.
                            ergebnis.Add(zeitstempel);
                        }

                        else
                        {
                            // A check-in start ends the collection: this stamp and all later ones
                            // are not returned.
                            weitergehen = false;
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbMobGetUeberhang", ex);
            }

            finally
            {
                conn.Close();
            }

            return ergebnis;
        }
    }
}
