/*
 * Reads and writes surcharge settings (ZuschlagSettings), each user's monthly surcharge balance
 * (ZuschlagsSaldo), and the calendar entries that rebook those balances. Each public method opens
 * its own SqlConnection from SingletoneDBConnection and applies MyCommandTimeout. Most failures
 * are logged through AppLogManager and rethrown as the project's SystemException with a message
 * key. Settings and balances use an isDeleted flag instead of physical deletes. Rebooking entries
 * are created together with an APPROVAL change row, found only while their latest change row is
 * not a CANCELATION, and cancelled by appending a CANCELATION row rather than by deleting the
 * entry.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data.Exceptions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

// Zuschläge

namespace Evrolor.Zeiterfassung.Database
{
    public class ZuschlagDB : BaseDB
    {
        #region ZuschalgSettings

        /// <summary>
        /// GetZuschlagEinstellungen keeps this order, so the first list element is the setting with
        /// the latest validFrom.
        /// </summary>
        protected internal const string SQL_SELECT_ZUSCHLAG_ALL = "SELECT * FROM ZuschlagSettings WHERE isDeleted = 0 ORDER BY validFrom DESC ";
        /// <summary>
        /// This query has no isDeleted filter, so a soft-deleted setting still returns its date.
        /// </summary>
        protected internal const string SQL_SELECT_ZUSCHLAG_VALID_FROM = "SELECT validFrom FROM ZuschlagSettings WHERE id = @ID";
        protected internal const string SQL_INSERT_ZUSCHLAG_EINSTELLUNGT = "INSERT INTO ZuschlagSettings " +
                                                                           "(nachtArbeitVon, NachArbeitBis, istSamstag, istSonntag, istFeiertag, istNacht, zuschlagTyp, SamstagZuschlag, SonntagZuschlag, FeiertagZuschlag, NachtZuschlag, isDeleted, validFrom, samstagTaxFree, sonntagTaxFree, feiertagTaxFree, nachtTaxFree) " +
                                                                           "VALUES " +
                                                                           "(@NACHT_ARBEIT_VON, @NACHT_ARBEIT_BIS, @IST_SAMSTAG, @IST_SONNTAG, @IST_FEIERTAG, @IST_NACHT, @ZUSCHLAG_TYP, @SAMSTAG_ZUSCHLAG, @SONNTAG_ZUSCHLAG, @FEIERTAG_ZUSCHLAG, @NACHT_ZUSCHLAG, 0, @VALID_FROM, @SAMSTAG_TAX_FREE, @SONNTAG_TAX_FREE, @FEIERTAG_TAX_FREE, @NACHT_TAX_FREE)";

        /// <summary>
        /// Every column is overwritten, including isDeleted and validFrom, so the caller must pass
        /// a fully populated object; any field left at its default replaces the stored value.
        /// </summary>
        protected internal const string SQL_UPDATE_ZUSCHLAG_EINSTELLUNGT = "UPDATE ZuschlagSettings SET " +
                                                                           "nachtArbeitVon = @NACHT_ARBEIT_VON, " +
                                                                           "NachArbeitBis = @NACHT_ARBEIT_BIS, " +
                                                                           "istSamstag = @IST_SAMSTAG, " +
                                                                           "istSonntag = @IST_SONNTAG, " +
                                                                           "istFeiertag = @IST_FEIERTAG, " +
                                                                           "istNacht = @IST_NACHT, " +
                                                                           "zuschlagTyp = @ZUSCHLAG_TYP, " +
                                                                           "SamstagZuschlag = @SAMSTAG_ZUSCHLAG, " +
                                                                           "SonntagZuschlag = @SONNTAG_ZUSCHLAG, " +
                                                                           "FeiertagZuschlag = @FEIERTAG_ZUSCHLAG, " +
                                                                           "NachtZuschlag = @NACHT_ZUSCHLAG, " +
                                                                           "isDeleted = @IS_DELETED, " +
                                                                           "validFrom = @VALID_FROM, " +
                                                                           "samstagTaxFree = @SAMSTAG_TAX_FREE, " +
                                                                           "sonntagTaxFree = @SONNTAG_TAX_FREE, " +
                                                                           "feiertagTaxFree = @FEIERTAG_TAX_FREE, " +
                                                                           "nachtTaxFree = @NACHT_TAX_FREE " +
                                                                           "WHERE id = @ID";

        /// <summary>
        /// The row stays in the table and only drops out of SQL_SELECT_ZUSCHLAG_ALL.
        /// </summary>
        protected internal const string SQL_DELETE_ZUSCHLAG_EINSTELLUNGT = "UPDATE ZuschlagSettings SET isDeleted = 1 WHERE id = @ID";

        /// <summary>
        /// Stores the taxed and tax-free balances for one user and month as whole seconds, choosing
        /// insert or update from whether a row already exists.
        /// </summary>
        public static void SaveZuschlagSaldo(ulong userId, DateTime monat, TimeSpan saldoTax, TimeSpan saldoTaxFree)
        {
            // This read uses a separate connection and finishes before this method opens its own,
            // so the insert-or-update decision rests on that one earlier read.
            var oldSaldo = GetZuschlagSaldo(userId, monat);
            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try {
                cmd.Connection = sqlConn;
                if (oldSaldo.HasValue)
                {
                    cmd.CommandText = SQL_UPDATE_ZUSCHLAG_SALDO;
                    // The stored pair is compared after GetZuschlagSaldo has run it through
                    // TimeSpanUtil.RoundMinutes, so the new values must equal those read-back
                    // values for the write to be skipped. The early return still runs the finally
                    // block, which closes a connection that was never opened.
                    if(oldSaldo.Value.Key == saldoTax && oldSaldo.Value.Value == saldoTaxFree)
                    {
                        // beide sind gleich nichts ändern
                        return;
                    }
                }
                else
                {
                    cmd.CommandText = SQL_INSERT_ZUSCHLAG_SALDO;
                }

                cmd.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId;
                cmd.Parameters.Add("@MONAT", SqlDbType.DateTime).Value = monat;
                // The cast drops fractional seconds, so 90.7 seconds is stored as 90.
                cmd.Parameters.Add("@SALDO_TAX", SqlDbType.Int).Value = (int)saldoTax.TotalSeconds;
                // The parameter name must match the spelling @SALDO_TAXT_FREE used in both
                // SQL_INSERT_ZUSCHLAG_SALDO and SQL_UPDATE_ZUSCHLAG_SALDO.
                cmd.Parameters.Add("@SALDO_TAXT_FREE", SqlDbType.Int).Value = (int)saldoTaxFree.TotalSeconds;
                sqlConn.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception exc) {
                AppLogManager.Error(exc);
                // The message key is the one used for saving settings, so callers cannot tell a
                // balance failure from a settings failure by the key alone.
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbSaveZuschlagEinstellungen", exc);
            }
            finally {
                sqlConn.Close();
            }
        }

        /// <summary>
        /// A setting with id 0 is inserted as a new row; any other id updates that row, including
        /// its isDeleted flag.
        /// </summary>
        public static void SaveZuschlagEinstellungen(Zuschlag zuschlag)
        {
            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try {
                cmd.Connection = sqlConn;
                if (zuschlag.id == 0)
                    cmd.CommandText = SQL_INSERT_ZUSCHLAG_EINSTELLUNGT;
                else
                    cmd.CommandText = SQL_UPDATE_ZUSCHLAG_EINSTELLUNGT;

                if(zuschlag.NachtarbeitVon.HasValue)
                    cmd.Parameters.Add("@NACHT_ARBEIT_VON", SqlDbType.Int).Value = zuschlag.NachtarbeitVon;
                else
                    cmd.Parameters.Add("@NACHT_ARBEIT_VON", SqlDbType.Int).Value = DBNull.Value;

                if (zuschlag.NachtarbeitBis.HasValue)
                    cmd.Parameters.Add("@NACHT_ARBEIT_BIS", SqlDbType.Int).Value = zuschlag.NachtarbeitBis;
                else
                    cmd.Parameters.Add("@NACHT_ARBEIT_BIS", SqlDbType.Int).Value = DBNull.Value;

                cmd.Parameters.Add("@IST_SAMSTAG", SqlDbType.Bit).Value = zuschlag.SamtagsArbeit;
                cmd.Parameters.Add("@IST_SONNTAG", SqlDbType.Bit).Value = zuschlag.SonntagsArbeit;
                cmd.Parameters.Add("@IST_FEIERTAG", SqlDbType.Bit).Value = zuschlag.FeiertageArbeit;
                cmd.Parameters.Add("@IST_NACHT", SqlDbType.Bit).Value = zuschlag.Nachtarbeit;
                // The enum is stored as its integer value. When loading, a missing value falls
                // back to 1.
                cmd.Parameters.Add("@ZUSCHLAG_TYP", SqlDbType.Int).Value = (int)zuschlag.Typ;
                cmd.Parameters.Add("@SAMSTAG_ZUSCHLAG", SqlDbType.Decimal).Value = zuschlag.SamtagZuschlag;
                cmd.Parameters.Add("@SONNTAG_ZUSCHLAG", SqlDbType.Decimal).Value = zuschlag.SonntagZuschlag;
                cmd.Parameters.Add("@FEIERTAG_ZUSCHLAG", SqlDbType.Decimal).Value = zuschlag.FeiertagZuschlag;
                cmd.Parameters.Add("@NACHT_ZUSCHLAG", SqlDbType.Decimal).Value = zuschlag.NachtZuschlag;
                cmd.Parameters.Add("@VALID_FROM", SqlDbType.DateTime).Value = zuschlag.ValidFrom;
                cmd.Parameters.Add("@SAMSTAG_TAX_FREE", SqlDbType.Bit).Value = zuschlag.SamtagTaxFree;
                cmd.Parameters.Add("@SONNTAG_TAX_FREE", SqlDbType.Bit).Value = zuschlag.SonntagTaxFree;
                cmd.Parameters.Add("@FEIERTAG_TAX_FREE", SqlDbType.Bit).Value = zuschlag.FeiertagTaxFree;
                cmd.Parameters.Add("@NACHT_TAX_FREE", SqlDbType.Bit).Value = zuschlag.NachtTaxFree;

                // Only the update text contains @IS_DELETED and @ID, so these parameters are added
                // only on that path.
                if (zuschlag.id != 0)
                {
                    cmd.Parameters.Add("@IS_DELETED", SqlDbType.Bit).Value = zuschlag.IsDeleted;
                    cmd.Parameters.Add("@ID", SqlDbType.Int).Value = zuschlag.id;
                }

                sqlConn.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception exc) {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbSaveZuschlagEinstellungen", exc);
            }
            finally {
                sqlConn.Close();
            }
        }

        /// <summary>
        /// Loads every active setting into a new ZuschlagEinstellungen. An empty table gives an
        /// empty Zuschlagen list, not null.
        /// </summary>
        public static ZuschlagEinstellungen GetZuschlagEinstellungen()
        {
            var result = new ZuschlagEinstellungen();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = sqlConn;
                cmd.CommandText = SQL_SELECT_ZUSCHLAG_ALL;

                sqlConn.Open();
                SqlDataReader dataReader = cmd.ExecuteReader();

                if (dataReader.HasRows)
                {
                    while (dataReader.Read())
                    {
                        // The conversion helpers supply defaults for missing values: false for the
                        // flags, 1 for the type, and each helper's own default for the amounts and
                        // the date.
                        var zuschlag = new Zuschlag()
                        {
                            id = dataReader["id"].ToIntOrDefault(),
                            NachtarbeitVon = dataReader["nachtArbeitVon"].ToDoubleOrNull(),
                            NachtarbeitBis = dataReader["NachArbeitBis"].ToDoubleOrNull(),
                            SamtagsArbeit = dataReader["istSamstag"].ToBoolOrDefault(false),
                            SonntagsArbeit = dataReader["istSonntag"].ToBoolOrDefault(false),
                            FeiertageArbeit = dataReader["istFeiertag"].ToBoolOrDefault(false),
                            Nachtarbeit = dataReader["istNacht"].ToBoolOrDefault(false),
                            Typ = (ZuschlagTyp)dataReader["zuschlagTyp"].ToIntOrDefault(1),
                            SamtagZuschlag = dataReader["SamstagZuschlag"].ToDoubleOrDefault(),
                            SonntagZuschlag = dataReader["SonntagZuschlag"].ToDoubleOrDefault(),
                            FeiertagZuschlag = dataReader["FeiertagZuschlag"].ToDoubleOrDefault(),
                            NachtZuschlag = dataReader["NachtZuschlag"].ToDoubleOrDefault(),
                            ValidFrom = dataReader["validFrom"].ToDateTimeOrDefault(),
                            SamtagTaxFree = dataReader["samstagTaxFree"].ToBoolOrDefault(false),
                            SonntagTaxFree = dataReader["sonntagTaxFree"].ToBoolOrDefault(false),
                            FeiertagTaxFree = dataReader["feiertagTaxFree"].ToBoolOrDefault(false),
                            NachtTaxFree = dataReader["nachtTaxFree"].ToBoolOrDefault(false),
                            IsChanged = false
                        };

                        // This is called after the object is filled and IsChanged is set to false,
                        // so CopyToBackup sees the object exactly as loaded from the database.
                        zuschlag.CopyToBackup();

                        result.Zuschlagen.Add(zuschlag);

                    }
                }
            }
            catch (Exception exc)
            {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbGetZuschlagEinstellungen", exc);
            }
            finally
            {
                sqlConn.Close();
            }

            return result;

        }

        /// <summary>
        /// Returns default(DateTime), which is DateTime.MinValue, when no row has this id, so
        /// callers must treat that value as "not found".
        /// </summary>
        public static DateTime GetZuschlagValidFrom(int zuschlagId)
        {
            var result = new DateTime();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = sqlConn;
                cmd.CommandText = SQL_SELECT_ZUSCHLAG_VALID_FROM;
                cmd.Parameters.Add("@ID", SqlDbType.Int).Value = zuschlagId;

                sqlConn.Open();
                SqlDataReader dataReader = cmd.ExecuteReader();

                if (dataReader.HasRows)
                {
                    while (dataReader.Read())
                    {
                        result = dataReader["validFrom"].ToDateTimeOrDefault();
                    }
                }
            }
            catch (Exception exc)
            {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbGetZuschlagValidFrom", exc);
            }
            finally
            {
                sqlConn.Close();
            }

            return result;
        }

        /// <summary>
        /// Only sets isDeleted. An id that matches no row affects nothing and raises no error.
        /// </summary>
        public static void DeleteZuschlagEinstellungen(Int32 zuschlagId)
        {
            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = sqlConn;
                cmd.CommandText = SQL_DELETE_ZUSCHLAG_EINSTELLUNGT;
                cmd.Parameters.Add("@ID", SqlDbType.Int).Value = zuschlagId;

                sqlConn.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception exc)
            {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbDeleteZuschlagEinstellungen", exc);
            }
            finally
            {
                sqlConn.Close();
            }
        }
        #endregion

        #region ZuschlagenSaldo

        protected internal const string SQL_SELECT_ZUSCHLAG_SALDO = "SELECT saldoTax, saldoTaxFree FROM ZuschlagsSaldo WHERE userId = @USER_ID AND monat = @MONAT";
        /// <summary>
        /// lastCalc is set from the database server's clock, not from the application's clock.
        /// </summary>
        protected internal const string SQL_INSERT_ZUSCHLAG_SALDO = "INSERT INTO ZuschlagsSaldo (userId, monat, saldoTax, saldoTaxFree, lastCalc) VALUES (@USER_ID, @MONAT, @SALDO_TAX, @SALDO_TAXT_FREE, GETDATE())";
        /// <summary>
        /// Only a row with isDeleted = 0 is updated.
        /// </summary>
        protected internal const string SQL_UPDATE_ZUSCHLAG_SALDO = "UPDATE ZuschlagsSaldo SET saldoTax = @SALDO_TAX, saldoTaxFree = @SALDO_TAXT_FREE, lastCalc = GETDATE() WHERE userId = @USER_ID AND monat = @MONAT AND isDeleted = 0 ";

        /// <summary>
        /// CROSS APPLY picks each entry's most recent change row by changeDateTime and drops
        /// entries that have none. An entry is returned only if its start and end both equal the
        /// given time and that latest change is not CANCELATION.
        /// </summary>
        protected internal const string SQL_SELECT_ZUSCHLAG_SALDO_UM_ENTRY = "SELECT ce.calendarEntryID " +
                                                                             "FROM CalendarEntry ce " +
                                                                             "CROSS APPLY (SELECT TOP 1 * FROM CalendarEntryChange cec WHERE ce.calendarEntryID = cec.calendarEntryID ORDER BY cec.changeDateTime DESC) AS last_entry " +
                                                                             "WHERE ce.userID = @USER_ID AND ce.entryStart = @ENTRY_START AND ce.entryEnd = @ENTRY_END AND ce.calendarEntryTypeID = @CALENDAR_ENTRY_TYPE_ID AND last_entry.calendarEntryChangeTypeID <> 'CANCELATION'";

        /// <summary>
        /// Also refreshes entryTimeStamp, so the entry shows when its overtime minutes were last
        /// rewritten.
        /// </summary>
        protected internal const string SQL_UPDATE_ZUSCHLAG_SALDO_UM_ENTRY = "UPDATE CalendarEntry SET overTimeMinutes = @OVER_TIME_MINUTES, entryTimeStamp = @ENTRY_TIME_STAMP WHERE calendarEntryID = @CALENDAR_ENTRY_ID";

        /// <summary>
        /// SCOPE_IDENTITY runs in the same batch, so ExecuteScalar returns the new calendarEntryID.
        /// leaveChargeInDays and synchronized are always 1 for these entries.
        /// </summary>
        protected internal const string SQL_INSERT_ZUSCHLAG_SALDO_UM_ENTRY = "INSERT INTO CalendarEntry (userID, entryStart, entryEnd, entryTimeStamp, calendarEntryTypeID, overTimeMinutes, comment, caption, leaveChargeInDays, synchronized) " +
                                                                             "VALUES (@USER_ID, @ENTRY_START, @ENTRY_END, @ENTRY_TIME_STAMP, @CALENDAR_ENTRY_TYPE_ID, @OVER_TIME_MINUTES, @COMMENT, @CAPTION, 1, 1); SELECT SCOPE_IDENTITY();";
        /// <summary>
        /// changerUserID is fixed at 0. The approval write and the cancellation write share this
        /// statement and differ only in the type and text parameters.
        /// </summary>
        protected internal const string SQL_INSERT_ZUSCHLAG_SALDO_UM_ENTRY_CHANGETABLE = "INSERT INTO CalendarEntryChange (changerUserID, calendarEntryID, changeDateTime, calendarEntryChangeTypeID, changeGUID) " +
                                                                                         "VALUES (0, @CALENDAR_ENTRY_ID, @CHANGE_DATE_TIME, @CALENDAR_ENTRY_CHANGE_TYPE_ID, @CHANGE_GUID)"; // CalendarEntryChangeType ENUM('REQUEST','CANCELATION','APPROVAL')

        /// <summary>
        /// Returns null when the user has no row for that month. Otherwise Key holds the taxed
        /// balance and Value the tax-free balance, each converted from seconds and passed through
        /// TimeSpanUtil.RoundMinutes.
        /// </summary>
        public static KeyValuePair<TimeSpan, TimeSpan>? GetZuschlagSaldo(UInt64 userId, DateTime monat)
        {
            KeyValuePair<TimeSpan, TimeSpan>? result = null;

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = sqlConn;
                cmd.CommandText = SQL_SELECT_ZUSCHLAG_SALDO;
                cmd.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId;
                cmd.Parameters.Add("@MONAT", SqlDbType.DateTime).Value = monat;

                sqlConn.Open();
                SqlDataReader dataReader = cmd.ExecuteReader();

                if (dataReader.HasRows)
                {
                    // If several rows match, each one overwrites result, so the last row read is
                    // returned.
                    while (dataReader.Read())
                    {
                        var saldoTax = TimeSpanUtil.RoundMinutes(TimeSpan.FromSeconds(dataReader["saldoTax"].ToIntOrDefault()));
                        var saldoTaxFree = TimeSpanUtil.RoundMinutes(TimeSpan.FromSeconds(dataReader["saldoTaxFree"].ToIntOrDefault()));
                        result = new KeyValuePair<TimeSpan, TimeSpan>(saldoTax, saldoTaxFree);
                    }
                }
            }
            catch (Exception exc)
            {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbGetZuschlagSaldo", exc);
            }
            finally
            {
                sqlConn.Close();
            }

            return result;
        }

        #endregion

        #region ZuschlagenSaldoUM

        /// <summary>
        /// Returns the id of an active rebooking entry for the user, time and type, or 0 if there
        /// is none. The same time is passed as both start and end, so only entries that start and
        /// end at that instant can match. If several match, the last one read wins.
        /// </summary>
        public static int GetZuschlagSaldoUMEntry(UInt64 userID, DateTime entryTime, int calendarEntryTypeID)
        {
            int entryID = 0;
            try
            {
                using (var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString)) {
                    sqlConn.Open();
                    using (SqlCommand cmd = sqlConn.CreateCommand())
                    {
                        cmd.CommandTimeout = MyCommandTimeout;
                        cmd.CommandText = SQL_SELECT_ZUSCHLAG_SALDO_UM_ENTRY;
                        cmd.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userID;
                        cmd.Parameters.Add("@ENTRY_START", SqlDbType.DateTime).Value = entryTime;
                        cmd.Parameters.Add("@ENTRY_END", SqlDbType.DateTime).Value = entryTime;
                        cmd.Parameters.Add("@CALENDAR_ENTRY_TYPE_ID", SqlDbType.Int).Value = calendarEntryTypeID;

                        using (SqlDataReader dataReader = cmd.ExecuteReader())
                        {
                            if (dataReader.HasRows)
                            {
                                while (dataReader.Read())
                                {
                                    entryID = dataReader["calendarEntryID"].ToIntOrDefault();
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exc) {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("GetZuschlagSaldoUMEntry", exc);
            }
            return entryID;
        }

        /// <summary>
        /// Rewrites the overtime minutes of an existing entry, found by GetZuschlagSaldoUMEntry,
        /// and stamps it with the application's local time.
        /// </summary>
        public static void UpdateZuschlagSaldoUMEntry(Int32 entryID, int overTimeMinutes) {

            try
            {
                using (var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(SQL_UPDATE_ZUSCHLAG_SALDO_UM_ENTRY, sqlConn))
                    {
                        cmd.CommandTimeout = MyCommandTimeout;
                        // The id is sent as BigInt to match calendarEntryID, even though the
                        // method takes an Int32.
                        cmd.Parameters.Add("@CALENDAR_ENTRY_ID", SqlDbType.BigInt).Value = entryID;
                        cmd.Parameters.Add("@ENTRY_TIME_STAMP", SqlDbType.DateTime).Value = DateTime.Now;
                        cmd.Parameters.Add("@OVER_TIME_MINUTES", SqlDbType.Int).Value = overTimeMinutes;

                        sqlConn.Open();
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception exc)
            {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("UpdateZuschlagSaldoUMEntry", exc);
            }
        }

        /// <summary>
        /// Inserts the booking and its APPROVAL change row in one transaction and commits both
        /// together. Until that row exists, the select
        /// statement cannot find the booking.
        /// </summary>
        public static void CreateZuschlagSaldoUMEntry(CalendarEntry entry)
        {
            // Set from ExecuteScalar and needed by the change-row insert before the commit.
            Int64 entryID = 0;
            using (var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                sqlConn.Open();
                // Opening the connection and starting the transaction happen outside the inner
                // try, so a failure there reaches the caller unlogged and unwrapped.
                using (var trans = sqlConn.BeginTransaction())
                {
                    using (var cmd = new SqlCommand()) {
                        cmd.Connection = sqlConn;
                        cmd.Transaction = trans;

                        cmd.CommandTimeout = MyCommandTimeout;
                        cmd.CommandText = SQL_INSERT_ZUSCHLAG_SALDO_UM_ENTRY;
                        cmd.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = entry.UserID;
                        cmd.Parameters.Add("@ENTRY_START", SqlDbType.DateTime).Value = entry.EntryStart;
                        cmd.Parameters.Add("@ENTRY_END", SqlDbType.DateTime).Value = entry.EntryEnd;
                        cmd.Parameters.Add("@ENTRY_TIME_STAMP", SqlDbType.DateTime).Value = DateTime.Now;
                        cmd.Parameters.Add("@CALENDAR_ENTRY_TYPE_ID", SqlDbType.Int).Value = entry.Type.ID;
                        cmd.Parameters.Add("@OVER_TIME_MINUTES", SqlDbType.Int).Value = entry.OverTimeMinutes;
                        cmd.Parameters.Add("@COMMENT", SqlDbType.NText).Value = entry.Comment;
                        cmd.Parameters.Add("@CAPTION", SqlDbType.NVarChar).Value = string.Empty;

                        try {
                            // SCOPE_IDENTITY is returned as a numeric value, so it is converted to
                            // Int64 before use.
                            entryID = Convert.ToInt64(cmd.ExecuteScalar());

                            // The APPROVAL change row is written in the same transaction, so the
                            // booking and its change row are committed or rolled back together.
                            CreateCalendarEntryChangeSaldoEntry(entryID, trans);

                            trans.Commit();
                        }
                        catch (Exception exc) {
                            // The rollback removes the inserted entry as well. A failure inside
                            // CreateCalendarEntryChangeSaldoEntry arrives here already wrapped
                            // once and is wrapped again.
                            trans.Rollback();
                            AppLogManager.Error(exc);
                            throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("CreateZuschlagSaldoUMEntry", exc);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Marks a new booking as approved. changerUserID is 0 and changeGUID holds a descriptive
        /// text, not a GUID. It runs inside the booking's transaction.
        /// </summary>
        private static void CreateCalendarEntryChangeSaldoEntry(Int64 entryID, SqlTransaction trans)
        {
            try
            {
                // The command must be bound to both the connection and the transaction. SqlClient
                // rejects a command without that transaction while the connection has one open.
                using (SqlCommand cmd = new SqlCommand(SQL_INSERT_ZUSCHLAG_SALDO_UM_ENTRY_CHANGETABLE, trans.Connection, trans))
                {
                    cmd.CommandTimeout = MyCommandTimeout;
                    cmd.Parameters.Add("@CALENDAR_ENTRY_ID", SqlDbType.BigInt).Value = entryID;
                    cmd.Parameters.Add("@CHANGE_DATE_TIME", SqlDbType.DateTime).Value = DateTime.Now;
                    cmd.Parameters.Add("@CALENDAR_ENTRY_CHANGE_TYPE_ID", SqlDbType.VarChar).Value = "APPROVAL"; // CalendarEntryChangeType ENUM('REQUEST','CANCELATION','APPROVAL')
                    cmd.Parameters.Add("@CHANGE_GUID", SqlDbType.NVarChar).Value = "System: automatische Umbuchung v. Zuschlaegen";


                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception exc)
            {
                // The exception is rethrown so that CreateZuschlagSaldoUMEntry can roll back.
                // Swallowing it would let the entry commit without its change row, and the lookup
                // query could never find that entry.
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("CreateCalendarEntryChangeSaldoEntry", exc);
            }
        }

        /// <summary>
        /// For each job, collects every active rebooking entry matching the user, the date and the
        /// entry's type, then writes a CANCELATION row for each one. Null or empty input does
        /// nothing. Duplicate jobs collect the same id twice and so produce two cancellation rows
        /// for it.
        /// </summary>
        public static void CancelZuschlagSaldoUMEntry(List<(UInt64 userID, DateTime date, CalendarEntry entry)> deleteJobList)
        {
            if (deleteJobList == null || deleteJobList.Count == 0)
                return;

            try
            {
                using (var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
                {
                    sqlConn.Open();

                    List<Int64> entryIDs = new List<Int64>();
                    foreach (var tuple in deleteJobList)
                    {
                        var userID = tuple.userID;
                        var date = tuple.date;
                        var entry = tuple.entry;
                        using (SqlCommand cmd = sqlConn.CreateCommand())
                        {
                            cmd.CommandTimeout = MyCommandTimeout;
                            cmd.CommandText = SQL_SELECT_ZUSCHLAG_SALDO_UM_ENTRY;
                            cmd.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userID;
                            cmd.Parameters.Add("@ENTRY_START", SqlDbType.DateTime).Value = date;
                            cmd.Parameters.Add("@ENTRY_END", SqlDbType.DateTime).Value = date;
                            cmd.Parameters.Add("@CALENDAR_ENTRY_TYPE_ID", SqlDbType.Int).Value = entry.Type.ID;

                            using (SqlDataReader dataReader = cmd.ExecuteReader())
                            {
                                // Unlike GetZuschlagSaldoUMEntry, this keeps every match rather
                                // than only the last one, and it skips ids of 0 or less.
                                while (dataReader.Read()) 
                                {
                                    Int64 entryID = dataReader["calendarEntryID"].ToLongOrDefault();
                                    if (entryID > 0) {
                                        entryIDs.Add(entryID);
                                    }
                                }
                            }
                        }
                    }
                    if (entryIDs.Count > 0)
                    {
                        // This runs on a second connection while this one is still open, and no
                        // transaction spans the lookups and the inserts.
                        CancelCalendarEntryChangeSaldoEntry(entryIDs);
                    }
                }
            }
            catch (Exception exc)
            {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("CancelZuschlagSaldoUMEntry", exc);
            }

        }

        /// <summary>
        /// Appends a CANCELATION change row for each id. That becomes each entry's latest change,
        /// so the lookup query no longer returns it. The rows are written one by one without a
        /// transaction, so a failure partway through leaves the earlier rows in place.
        /// </summary>
        private static void CancelCalendarEntryChangeSaldoEntry(List<Int64> entryIDs)
        {
            if (entryIDs == null || entryIDs.Count == 0)
                return;

            try
            {
                using (var sqlConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
                {
                    sqlConn.Open();

                    using (SqlCommand cmd = new SqlCommand(SQL_INSERT_ZUSCHLAG_SALDO_UM_ENTRY_CHANGETABLE, sqlConn))
                    {
                        cmd.CommandTimeout = MyCommandTimeout;

                        foreach (var entryID in entryIDs)
                        {
                            // One command is reused for all ids. Clearing the parameters first is
                            // required, because adding a parameter name a second time would make
                            // the command fail.
                            cmd.Parameters.Clear();
                            cmd.Parameters.Add("@CALENDAR_ENTRY_ID", SqlDbType.BigInt).Value = entryID;
                            // DateTime.Now is taken for each row, so rows from one call can carry
                            // slightly different change times.
                            cmd.Parameters.Add("@CHANGE_DATE_TIME", SqlDbType.DateTime).Value = DateTime.Now;
                            cmd.Parameters.Add("@CALENDAR_ENTRY_CHANGE_TYPE_ID", SqlDbType.VarChar).Value = "CANCELATION"; // CalendarEntryChangeType ENUM('REQUEST','CANCELATION','APPROVAL')
                            cmd.Parameters.Add("@CHANGE_GUID", SqlDbType.NVarChar).Value = "System: loeschen der automatischen Umbuchung";

                            cmd.ExecuteNonQuery();
                        }
                  
                    }
                }
            }
            catch (Exception exc)
            {
                AppLogManager.Error(exc);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("CreateCalendarEntryChangeSaldoEntry", exc);
            }
        }
        #endregion
    }
}
