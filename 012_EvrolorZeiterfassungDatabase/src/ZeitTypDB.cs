/*
 * Reads time-entry types from the TimeTableType table in SQL Server and maps the rows into
 * Artikel, ZeitTyp or TimeTableType objects. Each method opens its own connection from the
 * connection string held by SingletoneDBConnection. It runs one parameterized query with the
 * MyCommandTimeout inherited from BaseDB and closes the connection in finally. The lookups by id
 * pick the German or English name from a locale, while the per-user lists come from a join with
 * Time_User_Type and keep the English name only. Every failure is logged through AppLogManager and
 * rethrown as the project's SystemException with the key FehlerDbZeittypGet and the original
 * exception as its inner exception.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;

namespace Evrolor.Zeiterfassung.Database
{
    public class ZeitTypDB : BaseDB
    {
        /// <summary>
        /// Matches a type by id whatever its isEnabled or isVisible flags are, and is used by
        /// ErmittleZeittypMitId.
        /// </summary>
        public const string SQL_SELECT_ZEITTYP = "SELECT * FROM TimeTableType "
                                                    + "WHERE timeTableTypeID = @TTT_ID ";

        /// <summary>
        /// Same lookup as SQL_SELECT_ZEITTYP but skips disabled types, so ErmittleArtikel returns
        /// null for an id whose isEnabled is 0.
        /// </summary>
        public const string SQL_SELECT_ARTIKEL = "SELECT * FROM TimeTableType "
                                                    + "WHERE timeTableTypeID = @TTT_ID "
                                                    + "AND isEnabled = 1";

        public const string SQL_SELECT_ZEITTYP_4_USER = "SELECT * FROM TimeTableType, Time_User_Type "
                                                        + "WHERE [TimeTableType].timeTableTypeID = [Time_User_Type].typeId "
                                                        + "AND [TimeTableType].isEnabled = 1 "
                                                        + "AND [TimeTableType].isVisible = 1 "
                                                        + "AND [Time_User_Type].deleted = 0 "
                                                        + "AND [Time_User_Type].userId = @USR_ID";


        /// <summary>
        /// Ermittelt den Artikel mit der entsprechenden Id
        /// </summary>
        /// <param name="artikelId">Id des Artikels</param>
        /// <returns>Erzeugtes Artikel-Objekt</returns>
        public static Artikel ErmittleArtikel(int artikelId, string locale)
        {
            // Stays null when no enabled row matches, and that null is what the caller receives.
            Artikel artikel = null;

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            // The connection is created before the try block so that finally can close it on every
            // path through the try.
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = conn;
                command.CommandText = ZeitTypDB.SQL_SELECT_ARTIKEL;
                command.Parameters.Add("@TTT_ID", SqlDbType.Int).Value = artikelId;

                conn.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    // The id is matched exactly, so at most one row is expected, and the break at
                    // the end of the loop body stops after the first row in any case.
                    while (reader.Read())
                    {
                        artikel = new Artikel();
                        bool isAbsence = (bool)reader["isAbsence"];
                        bool isOutOfOffice = (bool)reader["isOutOfOffice"];
                        string name_EN = (string)reader["timeTableType"];
                        // The German name goes through CheckNull with null as the second argument,
                        // and the result is then tested against null in the locale check.
                        string name_DE = (string)BaseDB.CheckNull(reader["timeTableType_DE"], null);

                        artikel.ID = artikelId;
                        artikel.IsAbsence = isAbsence;
                        artikel.IsOutOfOffice = isOutOfOffice;

                        //Locale für UI setzen
                        if (name_DE != null && locale != null && locale.Equals("DE", StringComparison.InvariantCultureIgnoreCase))
                        {

                            artikel.Name = name_DE;
                        }
                        else
                        {
                            // Reached for any locale other than DE (compared case-insensitively),
                            // for a null locale, and whenever the German name is null. For
                            // example, locale "de" with a German name uses the German name, while
                            // locale "EN" or a missing German name uses timeTableType.
                            artikel.Name = name_EN;
                        }

                        // The as int? conversion gives null instead of throwing for a NULL column
                        // or any value that is not a boxed int, so the colors are optional.
                        artikel.BackColor = reader["BackColor"] as int?;
                        artikel.ForeColor = reader["ForeColor"] as int?;

                        bool isWawiImported = (bool)reader["isWawiImported"];
                        // The article number and wawiID are read only for imported types, and
                        // these direct casts need non-NULL values, otherwise the
                        // InvalidCastException ends in the catch block below.
                        if (isWawiImported)
                        {
                            artikel.ArtikelNummer = (string)reader["artikelnummer"];
                            artikel.WawiID = (long)reader["wawiID"];
                        }

                        break;
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbZeittypGet", e);
            }
            finally
            {
                conn.Close();
            }

            return artikel;
        }

        public static ZeitTyp ErmittleZeittypMitId(int zeittypId, string locale)
        {
            // Unlike ErmittleArtikel, this lookup also finds disabled types and treats an unknown
            // id as an error instead of returning null.
            ZeitTyp zeittyp = null;

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = conn;
                command.CommandText = ZeitTypDB.SQL_SELECT_ZEITTYP;
                command.Parameters.Add("@TTT_ID", SqlDbType.Int).Value = zeittypId;

                conn.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    // Created once before the loop, so if several rows came back each would
                    // overwrite the same fields and the last row would win.
                    zeittyp = new ZeitTyp();
                    while (reader.Read())
                    {
                        bool isOutOfOffice = (bool)reader["isOutOfOffice"];
                        string name_EN = (string)reader["timeTableType"];
                        string name_DE = (string)BaseDB.CheckNull(reader["timeTableType_DE"], null);

                        zeittyp.Id = zeittypId;
                        // Only the out-of-office flag is mapped here, and the absence flag and
                        // colors are not read.
                        zeittyp.Ausserhalb = isOutOfOffice;

                        //Locale für UI setzen
                        if (name_DE != null && locale != null && locale.Equals("DE", StringComparison.InvariantCultureIgnoreCase))
                        {

                            // Same locale rule as in ErmittleArtikel: the German name is used only
                            // for a DE locale and a non-null German column.
                            zeittyp.Bezeichnung = name_DE;
                        }
                        else if (name_DE != null)
                        {
                            zeittyp.Bezeichnung = name_EN;
                        }
                        else
                        {
                            zeittyp.Bezeichnung = name_EN;
                        }

                        // wawiID is read only when it is not NULL; otherwise it keeps its default. The
                        // unchecked conversion maps a negative value such as -1 to
                        // 18446744073709551615.
                        if (reader["wawiID"] != DBNull.Value)
                            zeittyp.WawiId = (ulong)(long)reader["wawiID"];
                    }
                }
                else
                {
                    // An id with no row is logged and raised as an exception rather than returned
                    // as null.
                    AppLogManager.Error("ErmittleZeittypMitId; FehlerDbZeittypGet");
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.ApplicationException("FehlerDbZeittypGet");
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbZeittypGet", e);
            }
            finally
            {
                conn.Close();
            }

            // Never null when the method returns normally.
            return zeittyp;
        }

        public static IEnumerable<TimeTableType> GetTimeTypes4ActUser(ulong userId)
        {
            // Returned as an empty list, not null, when the user has no matching types.
            List<TimeTableType> timeTables = new List<TimeTableType>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = conn;
                command.CommandText = ZeitTypDB.SQL_SELECT_ZEITTYP_4_USER;
                command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = userId;
                conn.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    TimeTableType tableType = null;
                    while (reader.Read())
                    {
                        TimeTableType tttDb = new TimeTableType();
                        // These columns are cast directly, so a NULL in any of them raises an
                        // exception that the catch block logs and wraps.
                        tttDb.ID = (int)reader["timeTableTypeID"];
                        // Only the English name is mapped, and no locale applies to the per-user
                        // lists.
                        tttDb.Name = (string)reader["timeTableType"];
                        tttDb.IsAbsence = (bool)reader["isAbsence"];
                        tttDb.IsOutOfOffice = (bool)reader["isOutOfOffice"];
                        tttDb.IsEnabled = (bool)reader["isEnabled"];
                        tttDb.IsVisible = (bool)reader["isVisible"];
                        tttDb.IsCustom = (bool)reader["isCustom"];

                        tttDb.BackColor = reader["BackColor"] as int?;
                        tttDb.ForeColor = reader["ForeColor"] as int?;

                        tableType = tttDb;

                        timeTables.Add(tableType);
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbZeittypGet", e);
            }
            finally
            {
                conn.Close();
            }
            return timeTables;
        }

        public static IEnumerable<TimeTableType> GetTimeTypes4User(ulong userId)
        {
            // Runs the same query with the same row mapping as GetTimeTypes4ActUser, so both
            // return equal lists for the same user id.
            List<TimeTableType> timeTables = new List<TimeTableType>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                command.Connection = conn;
                command.CommandText = ZeitTypDB.SQL_SELECT_ZEITTYP_4_USER;
                command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = userId;
                conn.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    TimeTableType tableType = null;
                    while (reader.Read())
                    {
                        TimeTableType tttDb = new TimeTableType();
                        // As in GetTimeTypes4ActUser, a NULL in any directly cast column ends in
                        // the wrapped SystemException.
                        tttDb.ID = (int)reader["timeTableTypeID"];
                        tttDb.Name = (string)reader["timeTableType"];
                        tttDb.IsAbsence = (bool)reader["isAbsence"];
                        tttDb.IsOutOfOffice = (bool)reader["isOutOfOffice"];
                        tttDb.IsEnabled = (bool)reader["isEnabled"];
                        tttDb.IsVisible = (bool)reader["isVisible"];
                        tttDb.IsCustom = (bool)reader["isCustom"];

                        tttDb.BackColor = reader["BackColor"] as int?;
                        tttDb.ForeColor = reader["ForeColor"] as int?;

                        tableType = tttDb;

                        timeTables.Add(tableType);
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbZeittypGet", e);
            }
            finally
            {
                conn.Close();
            }
            // Rows keep the order in which the database returns them, since the query has no ORDER
            // BY.
            return timeTables;
        }
    }
}
