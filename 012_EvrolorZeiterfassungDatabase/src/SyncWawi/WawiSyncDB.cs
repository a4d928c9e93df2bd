/*
 * Moves customer and article master data and time bookings between two SQL Server databases: the
 * time-tracking database, reached through SingletoneDBConnection.Instance.connectionString, and a
 * WaWi database whose connection string is passed to the methods that read or write it. Customers
 * and articles flagged pp_relevant are read from the WaWi and written into TimeKunde and
 * TimeTableType by the insert, update and deactivate methods. Unbilled bookings in TimeAbrechnung
 * are read, copied into WaWi_TimeAbrechnung with their local id as timeAbrechnungId, and then
 * flagged exportiert locally. Billed WaWi rows are read back, the local rows are flagged
 * abgerechnet through that id, and the WaWi rows are flagged abgerechnetSync. Each step sets the
 * flag that the next step's query filters on, and every write method runs its whole list in one
 * transaction that is rolled back on the first failing row.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Data.WawiSync;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;

namespace Evrolor.Zeiterfassung.Database.SyncWawi
{
    /// <summary>
    /// Declares only constant SQL text and static methods, so no instance state exists and calls
    /// share nothing but the connection strings. MyCommandTimeout, CheckNull and the
    /// AddTrackingData helpers are used unqualified but not declared here, so they are inherited.
    /// </summary>
    public class WawiSyncDB : BaseDB
    {
        /// <summary>
        /// Reads the WaWi address table. Only rows with pp_relevant = 1 become candidate customers,
        /// and GetPPRelevanteKunden maps just the ID and Name1 columns from them.
        /// </summary>
        private const string SQL_WAWI_GET_ALL_KUNDEN_WITH_PP_RELEVANT = "SELECT * FROM Wawi_Adressen WHERE pp_relevant = 1";
        /// <summary>
        /// Reads the WaWi article table with the same pp_relevant = 1 filter. GetPPRelevanteArtikel
        /// maps just ID, Bezeichnungkurz and Artikelnummer.
        /// </summary>
        private const string SQL_WAWI_GET_ALL_ARTIKEL_WITH_PP_RELEVANT = "SELECT * FROM Wawi_Artikel WHERE pp_relevant = 1";
        /// <summary>
        /// Selects WaWi rows that are billed but not yet reported back.
        /// UpdateZeitbuchungenAbgerechnetSynchronisiert sets abgerechnetSync = 1, so those rows
        /// drop out of this query on the next run.
        /// </summary>
        private const string SQL_WAWI_SELECT_ZEITBUCHUNGEN =
            "SELECT * FROM WaWi_TimeAbrechnung WHERE deleted = 0 AND abgerechnet = 1 AND abgerechnetSync = 0";
        /// <summary>
        /// Copies one local booking into the WaWi table. abgerechnet and deleted are fixed to 0 and
        /// the billing columns start as NULL. timeAbrechnungId receives the local TimeAbrechnung
        /// id, which is the key later used to flag the local row as billed.
        /// </summary>
        private const string SQL_WAWI_ZEITBUCHUNG_EXPORTIEREN =
            "INSERT INTO WaWi_TimeAbrechnung (dauer, timestampIdVon, timestampVon, timestampIdBis, timestampBis, typeId, projektId, projekt, kundeId, kommentar, wawiIdArtikel, wawiIdKunde, abgerechnet, deleted, timeAbrechnungId, abgerechnetTyp, abgerechnetDatum, abgerechnetKonto, mitarbeiterId, mitarbeiter, abgerechnetPositionId, abgerechnetBelegId, erstelltUserID, erstelltAm) VALUES (@DAUER, @ID_VON, @VON, @ID_BIS, @BIS, @TYPE_ID, @PRJ_ID, @PROJEKT, @KD_ID, @KOMMENTAR, @WAWI_ID_ARTIKEL, @WAWI_ID_KUNDE, 0, 0, @ZE_ID, NULL, NULL, NULL, @MA_ID, @MITARBEITER, NULL, NULL, @ERSTELLT_USER_ID, @ERSTELLT_DATUM)";
        
        /// <summary>
        /// Because of the abgerechnet = 1 AND deleted = 0 guard, an id that no longer meets those
        /// conditions updates zero rows. ExecuteNonQuery returns that count without raising an
        /// error, so the batch still counts as successful.
        /// </summary>
        private const string SQL_WAWI_ZEITBUCHUNG_ABGERECHNET_SYNC =
            "UPDATE WaWi_TimeAbrechnung SET abgerechnetSync = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID AND abgerechnet = 1 AND deleted = 0";

        
        /// <summary>
        /// The id &gt; 0 condition keeps any row with id 0 or below out of GetKunden.
        /// </summary>
        private const string SQL_GET_ALLE_KUNDEN =
            "SELECT * FROM TimeKunde WHERE id > 0";
        private const string SQL_INSERT_KUNDE = "INSERT INTO TimeKunde (wawiID, bezeichnung, aktiv, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@WAWI_ID, @BEZEICHNUNG, @AKTIV, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";
        /// <summary>
        /// Matches by wawiID. If several TimeKunde rows share a wawiID, all of them are changed,
        /// and a wawiID that matches no row changes nothing without raising an error.
        /// </summary>
        private const string SQL_UPDATE_KUNDE =
            "UPDATE TimeKunde SET bezeichnung = @BEZEICHNUNG, aktiv = @AKTIV, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE wawiID = @WAWI_ID";
        /// <summary>
        /// Makes the same change as SQL_UPDATE_KUNDE, but the key is the local TimeKunde id instead
        /// of the WaWi id.
        /// </summary>
        private const string SQL_UPDATE_KUNDE_OHNE_WAWI =
            "UPDATE TimeKunde SET bezeichnung = @BEZEICHNUNG, aktiv = @AKTIV, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID";

        /// <summary>
        /// Changes only aktiv and the change tracking. The row stays in the table, so GetKunden
        /// still returns it, with Aktiv false.
        /// </summary>
        private const string SQL_DEAKTIVIERE_KUNDE =
            "UPDATE TimeKunde SET aktiv = @AKTIV, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE wawiID = @WAWI_ID";

        /// <summary>
        /// Returns only rows created by the import, because SQL_INSERT_ARTIKEL writes
        /// isWawiImported = 1. Types with isWawiImported = 0 never appear in GetArtikel.
        /// </summary>
        private const string SQL_GET_ALLE_ARTIKEL =
            "SELECT * FROM TimeTableType WHERE isWawiImported = 1";
        /// <summary>
        /// Fixes isWawiImported to 1, isAbsence and isOutOfOffice to 0, and isVisible and isCustom
        /// to 1. SQL_GET_ALLE_ARTIKEL, SQL_UPDATE_ARTIKEL and SQL_DEAKTIVIERE_ARTIKEL all filter on
        /// isWawiImported = 1, so storing another value would hide the new row from all three.
        /// </summary>
        private const string SQL_INSERT_ARTIKEL = "INSERT INTO TimeTableType (wawiID, timeTableType, artikelnummer, isEnabled, isWawiImported, isAbsence, isOutOfOffice, isVisible, isCustom, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@WAWI_ID, @BEZEICHNUNG, @ARTIKEL_NR, @AKTIV, 1, 0, 0, 1, 1, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";
        /// <summary>
        /// The isWawiImported = 1 guard means a type with isWawiImported = 0 that carries the same
        /// wawiID is never overwritten by the import.
        /// </summary>
        private const string SQL_UPDATE_ARTIKEL =
            "UPDATE TimeTableType SET timeTableType = @BEZEICHNUNG, artikelnummer = @ARTIKEL_NR, isEnabled = @AKTIV, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE wawiID = @WAWI_ID AND isWawiImported = 1";
        /// <summary>
        /// Uses the same isWawiImported guard as SQL_UPDATE_ARTIKEL. Only isEnabled and the change
        /// tracking are written, so name and article number keep their last imported values.
        /// </summary>
        private const string SQL_DEAKTIVIERE_ARTIKEL =
            "UPDATE TimeTableType SET isEnabled = @AKTIV, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE wawiID = @WAWI_ID AND isWawiImported = 1";
        
        /// <summary>
        /// Limits the result to the user's undeleted stamps with timeTableTypeID above 1 and
        /// kundeId above 0. Rows are sorted ascending by timeStamp, so a caller walking the list
        /// sees them in time order.
        /// </summary>
        private const string SQL_SELECT_ALLE_ZEITSTEMPEL_DES_USERS_MIT_KUNDE =
            "SELECT * FROM TimeTable WHERE userID = @USER_ID AND isDeleted = 0 AND timeTableTypeID > 1 AND kundeId > 0 ORDER BY timeStamp";
        
        /// <summary>
        /// Has no filter on abgerechnet, exportiert or deleted, so every TimeAbrechnung row of the
        /// user is returned, whatever its state.
        /// </summary>
        private const string SQL_SELECT_ZEITBUCHUNGEN_DES_USERS =
            "SELECT * FROM TimeAbrechnung WHERE userId = @USER_ID";
        /// <summary>
        /// These three conditions define the export set. After the WaWi insert,
        /// UpdateZeitbuchungenAbrechnungExportiert sets exportiert = 1, which takes the rows out of
        /// this set.
        /// </summary>
        private const string SQL_SELECT_NICHT_EXPORTIERTE_ZEITBUCHUNGEN =
            "SELECT * FROM TimeAbrechnung WHERE exportiert = 0 AND abgerechnet = 0 AND deleted = 0";

        /// <summary>
        /// New rows start with abgerechnet, exportiert and deleted all 0, so they meet
        /// SQL_SELECT_NICHT_EXPORTIERTE_ZEITBUCHUNGEN as soon as the transaction commits.
        /// </summary>
        private const string SQL_INSERT_ZEITBUCHUNG_ABRECHNUNG =
            "INSERT INTO TimeAbrechnung (dauer, timestampIdVon, timestampVon, timestampIdBis, timestampBis, userId, typeId, projektId, kundeId, kommentar, wawiIdArtikel, wawiIdKunde, abgerechnet, exportiert, deleted, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@DAUER, @VON_ID, @VON, @BIS_ID, @BIS, @USR_ID, @TYPE_ID, @PRJ_ID, @KD_ID, @KOMMENTAR, @WAWI_ID_ARTIKEL, @WAWI_ID_KUNDE, 0, 0, 0, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";
            
        /// <summary>
        /// userId, the two timestamp ids and the erstellt columns are not rewritten. The
        /// abgerechnet = 0 AND deleted = 0 guard leaves billed or soft-deleted rows unchanged, with
        /// zero affected rows and no error.
        /// </summary>
        private const string SQL_UPDATE_ZEITBUCHUNG_ABRECHNUNG =
            "UPDATE TimeAbrechnung SET dauer = @DAUER, timestampVon = @VON, timestampBis = @BIS, typeId = @TYPE_ID, projektId = @PRJ_ID, kundeId = @KD_ID, kommentar = @KOMMENTAR, wawiIdArtikel = @WAWI_ID_ARTIKEL, wawiIdKunde = @WAWI_ID_KUNDE, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID AND abgerechnet = 0 AND deleted = 0";
        /// <summary>
        /// Checks only deleted = 0, not abgerechnet, so a soft-deleted row can never be marked
        /// exported.
        /// </summary>
        private const string SQL_UPDATE_ZEITBUCHUNG_ABRECHNUNG_EXPORTIERT =
            "UPDATE TimeAbrechnung SET exportiert = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID AND deleted = 0";

        /// <summary>
        /// Soft delete: the row stays in the table with deleted = 1. The abgerechnet = 0 guard
        /// means billed bookings are never deleted this way.
        /// </summary>
        private const string SQL_DEAKTIVIEREN_ZEITBUCHUNG_ABRECHNUNG =
            "UPDATE TimeAbrechnung SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID AND abgerechnet = 0";

        /// <summary>
        /// Has no condition besides id, so the row is flagged even if it is deleted or already
        /// billed. The id it receives comes from the WaWi row's timeAbrechnungId.
        /// </summary>
        private const string SQL_ZEITBUCHUNG_UPDATE_ABGERECHNET = "UPDATE TimeAbrechnung SET abgerechnet = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID";


        
        #region ## WaWi Sync ##
        /// <summary>
        /// Alle abgerechneten, aber nich synchronisierten Datensätze Abgerechnet_Sync = 1 in der Tabelle WaWi_TimeAbrechnung setzen
        /// </summary>
        public static bool UpdateZeitbuchungenAbgerechnetSynchronisiert(string wawiConnectionString, List<ZeitbuchungWawi> abgerechnetNichtSynchronisiert)
        {
            // Returns true only after the transaction covering the whole list commits. An
            // exception in the loop or the commit is logged, rolls back every row and yields
            // false, leaving all rows still selectable by SQL_WAWI_SELECT_ZEITBUCHUNGEN. An empty
            // list commits an empty transaction and returns true.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(wawiConnectionString))
            {
                // Opening the connection and beginning the transaction happen before the try. A
                // failure at that point reaches the caller as an exception instead of a false
                // result.
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                // The command must carry this transaction. SqlClient refuses to run a command on a
                // connection with a pending local transaction when the command's Transaction
                // property is unset.
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var zeitbuchung in abgerechnetNichtSynchronisiert)
                    {
                        
                        cmd.CommandText = SQL_WAWI_ZEITBUCHUNG_ABGERECHNET_SYNC;

                        // One SqlCommand is reused for every row. Clearing drops the previous
                        // row's parameters, so each execution declares @ID and the tracking names
                        // exactly once instead of accumulating them.
                        cmd.Parameters.Clear();

                        // This is the WaWi row's own id, not timeAbrechnungId, because the
                        // statement updates WaWi_TimeAbrechnung itself.
                        cmd.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.id;


                        // The statement names @GEAENDERT_USER_ID and @GEAENDERT_DATUM, and no line
                        // in this method adds them. This call has to supply them, or the execution
                        // fails and the batch rolls back.
                        AddTrackingDataUpdate(cmd);
                                                
                        cmd.ExecuteNonQuery();
                        
                    }

                    // Committing only after the loop makes the batch all-or-nothing. If row 3 of 5
                    // throws, the updates to rows 1 and 2 are rolled back as well.
                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    // A failing rollback is caught and logged on its own, so the method still
                    // returns false instead of throwing.
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Exportieren aller Zeitbuchungen die nicht in die WaWi exportiert worden ist. TimeAbrechnung der WaWi benutzen.
        /// </summary>
        public static bool ZeitbuchungenSyncZEWawi(string wawiConnectionString, List<Zeitbuchung> nichtExportiert)
        {
            // Writes only to the WaWi database given by wawiConnectionString and never touches the
            // local rows, so flagging them exportiert needs a separate call to
            // UpdateZeitbuchungenAbrechnungExportiert. A false result means the transaction was
            // rolled back and none of the rows were inserted.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(wawiConnectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                // This named local transaction covers all inserts of the list. The command is
                // bound to it below, which SqlClient requires before any command may run on this
                // connection.
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var zeitbuchung in nichtExportiert)
                    {

                        cmd.CommandText = SQL_WAWI_ZEITBUCHUNG_EXPORTIEREN;

                        cmd.Parameters.Clear();

                        // The duration is sent as TimeSpan ticks in a bigint. For example, 1 h 30
                        // min is 54,000,000,000 ticks of 100 ns each.
                        cmd.Parameters.Add("@DAUER", System.Data.SqlDbType.BigInt).Value = zeitbuchung.dauer.Ticks;
                        cmd.Parameters.Add("@ID_VON", System.Data.SqlDbType.BigInt).Value = zeitbuchung.vonId;
                        // DateTimeOffset keeps the offset of each stamp, so von and bis keep the
                        // same offset in both databases.
                        cmd.Parameters.Add("@VON", System.Data.SqlDbType.DateTimeOffset).Value = zeitbuchung.von;
                        cmd.Parameters.Add("@ID_BIS", System.Data.SqlDbType.BigInt).Value = zeitbuchung.bisId;
                        cmd.Parameters.Add("@BIS", System.Data.SqlDbType.DateTimeOffset).Value = zeitbuchung.bis;
                        cmd.Parameters.Add("@TYPE_ID", System.Data.SqlDbType.Int).Value = zeitbuchung.zeittypId;
                        cmd.Parameters.Add("@PRJ_ID", System.Data.SqlDbType.Int).Value = zeitbuchung.projektId;
                        // projekt and mitarbeiter (further down) exist only in the WaWi table. The
                        // local TimeAbrechnung insert has no such columns.
                        cmd.Parameters.Add("@PROJEKT", System.Data.SqlDbType.NVarChar).Value = zeitbuchung.projekt;
                        cmd.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.kundeId;
                        cmd.Parameters.Add("@KOMMENTAR", System.Data.SqlDbType.NVarChar).Value = zeitbuchung.kommentar;
                        cmd.Parameters.Add("@WAWI_ID_ARTIKEL", System.Data.SqlDbType.BigInt).Value = zeitbuchung.wawiIdArtikel;
                        cmd.Parameters.Add("@WAWI_ID_KUNDE", System.Data.SqlDbType.BigInt).Value = zeitbuchung.wawiIdKunde;
                        // @ZE_ID is the local TimeAbrechnung id and is stored as timeAbrechnungId.
                        // ZeitbuchungenSyncWawiZE later follows this link back to the local row.
                        cmd.Parameters.Add("@ZE_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.id;
                        cmd.Parameters.Add("@MA_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.mitarbeiterId;
                        cmd.Parameters.Add("@MITARBEITER", System.Data.SqlDbType.NVarChar).Value = zeitbuchung.mitarbeiter;

                        // The statement needs only the creation parameters @ERSTELLT_USER_ID and
                        // @ERSTELLT_DATUM from this call. SQL_INSERT_ZEITBUCHUNG_ABRECHNUNG, by
                        // contrast, also names the geaendert pair.
                        AddTrackingDataInsertOnly(cmd);

                        // The statement has no existence check. A booking that appears twice in
                        // the list, or is exported again after a failed local flag, becomes a
                        // second WaWi row.
                        cmd.ExecuteNonQuery();

                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Abgerechnet Flag auf true in der Zeiterfassung setzen
        /// </summary>
        public static bool ZeitbuchungenSyncWawiZE(List<ZeitbuchungWawi> exportiert)
        {
            // Works on the time-tracking database, taking WaWi rows read by
            // ErmittleAlleExportiertenZeitbuchungen. On false no local row is flagged abgerechnet,
            // and the WaWi rows stay selectable until their abgerechnetSync is set.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var z in exportiert)
                    {
                        // Statement text is reassigned on every pass, but it is the same update
                        // for every row of the list.
                        cmd.CommandText = SQL_ZEITBUCHUNG_UPDATE_ABGERECHNET;

                        cmd.Parameters.Clear();

                        // Uses timeAbrechnungId rather than id, because the target is the local
                        // TimeAbrechnung row that was exported under that id.
                        cmd.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = z.timeAbrechnungId;

                        // Supplies the @GEAENDERT_USER_ID and @GEAENDERT_DATUM parameters that
                        // SQL_ZEITBUCHUNG_UPDATE_ABGERECHNET names but no line here adds.
                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }
        /// <summary>
        /// Liste aller Kunden der Zeiterfassung zurückgeben
        /// </summary>
        public static List<Data.Kunde> GetKunden()
        {
            // Opens its own connection, reads every TimeKunde row with id > 0 and maps four
            // columns. An empty table gives an empty list. Any failure is logged and rethrown as
            // SystemException, including a NULL in a mapped column, which makes the unboxing cast
            // throw.
            var result = new List<Data.Kunde>();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_GET_ALLE_KUNDEN;
                
                conn.Open();
                var reader = cmd.ExecuteReader();

                Data.Kunde kunde = null;
                // When HasRows is false the loop is skipped and the empty list is returned.
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        kunde = new Data.Kunde();
                        // Unboxing needs the exact stored type. id and wawiID are read as long, so
                        // a column stored as another integer type throws InvalidCastException.
                        kunde.ID = (long)reader["id"];
                        kunde.WawiID = (long)reader["wawiID"];
                        kunde.Bezeichnung = (string)reader["bezeichnung"];
                        kunde.Aktiv = (bool)reader["aktiv"];
                        z++;

                        result.Add(kunde);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("GetKunden", ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }
        
        /// <summary>
        /// Liste der PP-relevanten Kunden aus der WaWi zurückgeben
        /// </summary>
        public static List<Data.Kunde> GetPPRelevanteKunden(string wawiConnectionString)
        {
            // Builds Kunde objects from WaWi addresses. ID keeps its default, WawiID comes from
            // the WaWi ID and Aktiv is set to true for every returned customer. Failures are
            // logged and rethrown as SystemException.
            var result = new List<Data.Kunde>();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(wawiConnectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_WAWI_GET_ALL_KUNDEN_WITH_PP_RELEVANT;

                conn.Open();
                var reader = cmd.ExecuteReader();

                Data.Kunde kunde = null;
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        kunde = new Data.Kunde();
                        // The WaWi ID column is unboxed as int and then widened to the long
                        // WawiID. Name1 becomes Bezeichnung.
                        kunde.WawiID = (int)reader["ID"];
                        kunde.Bezeichnung = (string)reader["Name1"];
                        kunde.Aktiv = true;
                        z++;

                        result.Add(kunde);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("GetPPRelevanteKunden", ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        /// <summary>
        /// Liste der gebuchten Zeitstempel mit Kunde für den Mitarbeiter zurückgeben
        /// </summary>
        public static List<ZeiterfassungZeitstempel> ErmittleAlleZeitstempelDesMitarbeitersMitKunde(ulong mitarbeiterId)
        {
            // Reads the user's undeleted stamps that carry a customer, in time order, into
            // ZeiterfassungZeitstempel objects. UserId is copied from the argument, not from the
            // row. A read failure is logged and rethrown as SystemException.
            var result = new List<ZeiterfassungZeitstempel>();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_SELECT_ALLE_ZEITSTEMPEL_DES_USERS_MIT_KUNDE;
                cmd.Parameters.Add("@USER_ID", System.Data.SqlDbType.Int).Value = mitarbeiterId;

                conn.Open();
                var reader = cmd.ExecuteReader();

                ZeiterfassungZeitstempel zeitstempel = null;
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        zeitstempel = new ZeiterfassungZeitstempel();
                        zeitstempel.Id = (long)reader["timestampID"];
                        zeitstempel.UserId = mitarbeiterId;
                        zeitstempel.TimeTableTypeId = (int)reader["timeTableTypeID"];
                        // timeStamp must be stored as a DateTimeOffset type, since it is unboxed
                        // directly to DateTimeOffset.
                        zeitstempel.TimeStamp = (DateTimeOffset)reader["timeStamp"];
                        zeitstempel.ProjektId = (int)reader["projectID"];
                        // kundeId is a bigint, unboxed as long and then converted to ulong. The
                        // query's kundeId > 0 condition keeps the value positive.
                        zeitstempel.KundeId = (ulong)(long)reader["kundeId"];
                        zeitstempel.IstStart = (bool)reader["isStart"];
                        zeitstempel.Kommentar = (string)CheckNull(reader["comment"], "");
                        zeitstempel.AutoWorktime = (bool)reader["autoWorktime"];
                        zeitstempel.IsMehrMaxArtbeitZeit = reader["isMehrArtbeit"].ToBoolOrNull();
                        
                        z++;

                        result.Add(zeitstempel);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("GetArtikel", ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }


        /// <summary>
        /// Deaktivieren aller Zeitbuchungen die noch nicht abgerechnet wurden
        /// </summary>
        public static bool DeaktivierenZeitbuchungenAbrechnung(List<Data.Zeitbuchung> deaktivierenZeitbuchungen)
        {
            // Soft-deletes the given bookings in one transaction. A billed booking is skipped by
            // the statement's abgerechnet = 0 guard but still counts toward a true result.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var zeitbuchung in deaktivierenZeitbuchungen)
                    {

                        cmd.CommandText = SQL_DEAKTIVIEREN_ZEITBUCHUNG_ABRECHNUNG;

                        cmd.Parameters.Clear();

                        // The booking is identified only by its local id; all other fields of the
                        // object are ignored.
                        cmd.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.id;

                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                    // The using block disposes the connection again on exit.
                    conn.Dispose();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Updaten aller Zeitbuchungen die noch nicht abgerechnet wurden
        /// </summary>
        public static bool UpdateZeitbuchungenAbrechnung(List<Data.Zeitbuchung> updateZeitbuchungen)
        {
            // Rewrites times, duration, type, project, customer, comment and WaWi ids of each
            // booking, matched by id. userId, the timestamp ids and the creation tracking keep
            // their stored values.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var zeitbuchung in updateZeitbuchungen)
                    {

                        cmd.CommandText = SQL_UPDATE_ZEITBUCHUNG_ABRECHNUNG;

                        cmd.Parameters.Clear();

                        cmd.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.id;
                        // The duration is stored as ticks here as well, so both tables use the
                        // same unit for dauer.
                        cmd.Parameters.Add("@DAUER", System.Data.SqlDbType.BigInt).Value = zeitbuchung.dauer.Ticks;
                        cmd.Parameters.Add("@VON", System.Data.SqlDbType.DateTimeOffset).Value = zeitbuchung.von;
                        cmd.Parameters.Add("@BIS", System.Data.SqlDbType.DateTimeOffset).Value = zeitbuchung.bis;
                        cmd.Parameters.Add("@TYPE_ID", System.Data.SqlDbType.Int).Value = zeitbuchung.zeittypId;
                        cmd.Parameters.Add("@PRJ_ID", System.Data.SqlDbType.Int).Value = zeitbuchung.projektId;
                        cmd.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.kundeId;
                        cmd.Parameters.Add("@KOMMENTAR", System.Data.SqlDbType.NVarChar).Value = zeitbuchung.kommentar;
                        cmd.Parameters.Add("@WAWI_ID_ARTIKEL", System.Data.SqlDbType.BigInt).Value = zeitbuchung.wawiIdArtikel;
                        cmd.Parameters.Add("@WAWI_ID_KUNDE", System.Data.SqlDbType.BigInt).Value = zeitbuchung.wawiIdKunde;

                        // Adds the change tracking parameters that
                        // SQL_UPDATE_ZEITBUCHUNG_ABRECHNUNG names but this method does not add
                        // itself.
                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }
        
        /// <summary>
        /// Zeitbuchung als exportiert markieren
        /// </summary>
        public static bool UpdateZeitbuchungenAbrechnungExportiert(List<Data.Zeitbuchung> updateZeitbuchungen)
        {
            // Runs against the local database, separately from ZeitbuchungenSyncZEWawi. If this
            // fails after the WaWi insert committed, the rows keep exportiert = 0 and are selected
            // for export again.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var zeitbuchung in updateZeitbuchungen)
                    {

                        cmd.CommandText = SQL_UPDATE_ZEITBUCHUNG_ABRECHNUNG_EXPORTIERT;

                        cmd.Parameters.Clear();

                        // Only the id is sent, so the same list that was passed to
                        // ZeitbuchungenSyncZEWawi can be reused unchanged.
                        cmd.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.id;

                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Alle neuen Zeitbuchungen einfügen
        /// </summary>
        public static bool InsertZeitbuchungenAbrechnung(List<Data.Zeitbuchung> insertZeitbuchungen)
        {
            // Inserts each booking as a new row whose id the database assigns. The object's own id
            // is not sent, so a booking passed twice becomes two rows.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var zeitbuchung in insertZeitbuchungen)
                    {

                        cmd.CommandText = SQL_INSERT_ZEITBUCHUNG_ABRECHNUNG;

                        cmd.Parameters.Clear();

                        cmd.Parameters.Add("@DAUER", System.Data.SqlDbType.BigInt).Value = zeitbuchung.dauer.Ticks;
                        cmd.Parameters.Add("@VON_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.vonId;
                        cmd.Parameters.Add("@VON", System.Data.SqlDbType.DateTimeOffset).Value = zeitbuchung.von;
                        cmd.Parameters.Add("@BIS_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.bisId;
                        cmd.Parameters.Add("@BIS", System.Data.SqlDbType.DateTimeOffset).Value = zeitbuchung.bis;
                        // mitarbeiterId is stored in userId, the column that
                        // SQL_SELECT_ZEITBUCHUNGEN_DES_USERS filters on.
                        cmd.Parameters.Add("@USR_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.mitarbeiterId;
                        cmd.Parameters.Add("@TYPE_ID", System.Data.SqlDbType.Int).Value = zeitbuchung.zeittypId;
                        cmd.Parameters.Add("@PRJ_ID", System.Data.SqlDbType.Int).Value = zeitbuchung.projektId;
                        cmd.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = zeitbuchung.kundeId;
                        cmd.Parameters.Add("@KOMMENTAR", System.Data.SqlDbType.NVarChar).Value = zeitbuchung.kommentar;
                        cmd.Parameters.Add("@WAWI_ID_ARTIKEL", System.Data.SqlDbType.BigInt).Value = zeitbuchung.wawiIdArtikel;
                        cmd.Parameters.Add("@WAWI_ID_KUNDE", System.Data.SqlDbType.BigInt).Value = zeitbuchung.wawiIdKunde;

                        // This statement names both the erstellt and the geaendert parameters, so
                        // the tracking call here has to supply all four.
                        AddTrackingDataInsert(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Liste der Zeitbuchungen des Mitarbeiters zurückgeben
        /// </summary>
        public static List<Data.Zeitbuchung> ErmittleNichtAbgerechneteZeitbuchungenAbrechnungFuerMitarbeiter(ulong mitarbeiterId)
        {
            // Maps every TimeAbrechnung row of the user, including the abgerechnet and exportiert
            // flags, so a caller can tell billed, exported and open bookings apart. mitarbeiterId
            // is taken from the argument. Failures are logged and rethrown as SystemException.
            var result = new List<Data.Zeitbuchung>();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_SELECT_ZEITBUCHUNGEN_DES_USERS;
                cmd.Parameters.Add("@USER_ID", System.Data.SqlDbType.Int).Value = mitarbeiterId;

                conn.Open();
                var reader = cmd.ExecuteReader();

                Data.Zeitbuchung zeitbuchung = null;
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        zeitbuchung = new Data.Zeitbuchung();
                        // Bigint columns are unboxed as long and then converted to ulong. For
                        // example, a stored 42 becomes 42UL.
                        zeitbuchung.id = (ulong)(long)reader["id"];
                        zeitbuchung.vonId = (ulong)(long)reader["timestampIdVon"];
                        zeitbuchung.von = (DateTimeOffset)reader["timestampVon"];
                        zeitbuchung.bisId = (ulong)(long)reader["timestampIdBis"];
                        zeitbuchung.bis = (DateTimeOffset)reader["timestampBis"];
                        zeitbuchung.mitarbeiterId = mitarbeiterId;
                        zeitbuchung.zeittypId = (int)reader["typeId"];
                        zeitbuchung.projektId = (int)reader["projektId"];
                        zeitbuchung.kundeId = (ulong)(long)reader["kundeId"];
                        // kommentar is cast directly with no DBNull check, so a NULL comment
                        // throws and ends the read with a SystemException.
                        zeitbuchung.kommentar = (string)reader["kommentar"];
                        zeitbuchung.wawiIdArtikel = (ulong)(long)reader["wawiIdArtikel"];
                        zeitbuchung.wawiIdKunde = (ulong)(long)reader["wawiIdKunde"];
                        zeitbuchung.abgerechnet = (bool)reader["abgerechnet"];
                        zeitbuchung.exportiert = (bool)reader["exportiert"];

                        z++;

                        result.Add(zeitbuchung);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("GetArtikel", ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        /// <summary>
        /// Liste der noch nicht exportierten Zeitbuchungen zurückgeben
        /// </summary>
        public static List<Data.Zeitbuchung> ErmittleNichtExportierteZeitbuchungenAbrechnung()
        {
            // Reads across all users and takes mitarbeiterId from the userId column of each row.
            // The result is the list that ZeitbuchungenSyncZEWawi and then
            // UpdateZeitbuchungenAbrechnungExportiert work on.
            var result = new List<Data.Zeitbuchung>();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_SELECT_NICHT_EXPORTIERTE_ZEITBUCHUNGEN;

                conn.Open();
                var reader = cmd.ExecuteReader();

                Data.Zeitbuchung zeitbuchung = null;
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        zeitbuchung = new Data.Zeitbuchung();
                        zeitbuchung.id = (ulong)(long)reader["id"];
                        zeitbuchung.vonId = (ulong)(long)reader["timestampIdVon"];
                        zeitbuchung.von = (DateTimeOffset)reader["timestampVon"];
                        zeitbuchung.bisId = (ulong)(long)reader["timestampIdBis"];
                        zeitbuchung.bis = (DateTimeOffset)reader["timestampBis"];
                        // userId comes from the row here, because this query is not limited to one
                        // user.
                        zeitbuchung.mitarbeiterId = (ulong)(long)reader["userId"];
                        zeitbuchung.zeittypId = (int)reader["typeId"];
                        zeitbuchung.projektId = (int)reader["projektId"];
                        zeitbuchung.kundeId = (ulong)(long)reader["kundeId"];
                        zeitbuchung.kommentar = (string)reader["kommentar"];
                        zeitbuchung.wawiIdArtikel = (ulong)(long)reader["wawiIdArtikel"];
                        zeitbuchung.wawiIdKunde = (ulong)(long)reader["wawiIdKunde"];
                        zeitbuchung.abgerechnet = (bool)reader["abgerechnet"];
                        zeitbuchung.exportiert = (bool)reader["exportiert"];

                        z++;

                        result.Add(zeitbuchung);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("GetArtikel", ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        #endregion

        /// <summary>
        /// Deaktivieren aller Kunden die nicht (mehr) vorhande sind
        /// </summary>
        public static void DeaktivierenKunden(List<Data.Kunde> deaktivierenKunden)
        {
            // Returns nothing. A failure is logged and rolled back but never reported, so the
            // caller cannot tell whether the customers were deactivated.
            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var kunde in deaktivierenKunden)
                    {
                        cmd.CommandText = SQL_DEAKTIVIERE_KUNDE;

                        cmd.Parameters.Clear();
                        // Only WawiID identifies the customer. Bezeichnung and Aktiv of the passed
                        // object are ignored, and aktiv is always written as false.
                        cmd.Parameters.Add("@WAWI_ID", System.Data.SqlDbType.Int).Value = kunde.WawiID;
                        cmd.Parameters.Add("@AKTIV", System.Data.SqlDbType.Bit).Value = false;

                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        // A rollback failure is also written to the console before it is logged.
                        Console.WriteLine("Rollback Exception Type: {0}", ex2.GetType());
                        Console.WriteLine("  Message: {0}", ex2.Message);

                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Alle Kunden updaten
        /// </summary>
        public static void UpdateKunden(List<Data.Kunde> updateKunden)
        {
            // Updates name and aktiv of every customer matched by wawiID in one transaction. Like
            // the other customer writers it returns nothing and swallows errors after the
            // rollback.
            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var kunde in updateKunden)
                    {
                        cmd.CommandText = SQL_UPDATE_KUNDE;

                        cmd.Parameters.Clear();

                        cmd.Parameters.Add("@WAWI_ID", System.Data.SqlDbType.Int).Value = kunde.WawiID;
                        // Bezeichnung is sent as VarChar here, while the WaWi export of projekt
                        // and mitarbeiter uses NVarChar.
                        cmd.Parameters.Add("@BEZEICHNUNG", System.Data.SqlDbType.VarChar).Value = kunde.Bezeichnung;
                        cmd.Parameters.Add("@AKTIV", System.Data.SqlDbType.Bit).Value = kunde.Aktiv;

                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Alle Kunden ohne WaWi-Bezug anhand der ID updaten
        /// </summary>
        public static void UpdateKundenOhneWaWi(List<Data.Kunde> updateKunden)
        {
            // Same update as UpdateKunden, but matched by kunde.ID. The passed objects must
            // therefore carry the local id, as filled by GetKunden.
            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var kunde in updateKunden)
                    {
                        cmd.CommandText = SQL_UPDATE_KUNDE_OHNE_WAWI;

                        cmd.Parameters.Clear();

                        // Only the local ID decides the target row. WawiID of the object is
                        // neither sent nor changed.
                        cmd.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = kunde.ID;
                        cmd.Parameters.Add("@BEZEICHNUNG", System.Data.SqlDbType.VarChar).Value = kunde.Bezeichnung;
                        cmd.Parameters.Add("@AKTIV", System.Data.SqlDbType.Bit).Value = kunde.Aktiv;

                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Alle neuen Kunden einfügen
        /// </summary>
        public static void InsertKunden(List<Data.Kunde> insertKunden)
        {
            // Inserts each customer as a new row with the given WawiID. The statement has no
            // existence check, so a WawiID already present ends up in two rows.
            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var kunde in insertKunden)
                    {
                        cmd.CommandText = SQL_INSERT_KUNDE;

                        cmd.Parameters.Clear();

                        cmd.Parameters.Add("@WAWI_ID", System.Data.SqlDbType.Int).Value = kunde.WawiID;
                        cmd.Parameters.Add("@BEZEICHNUNG", System.Data.SqlDbType.VarChar).Value = kunde.Bezeichnung;
                        cmd.Parameters.Add("@AKTIV", System.Data.SqlDbType.Bit).Value = kunde.Aktiv;
                        
                        AddTrackingDataInsert(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Liste der aus der WaWi importierten Artikel zurückgeben
        /// </summary>
        public static List<Data.Artikel> GetArtikel()
        {
            // Reads only the imported article types into Artikel objects. An empty result gives an
            // empty list. Failures are logged and rethrown as SystemException.
            var result = new List<Data.Artikel>();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_GET_ALLE_ARTIKEL;
                
                conn.Open();
                var reader = cmd.ExecuteReader();

                Data.Artikel artikel = null;
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        artikel = new Data.Artikel();
                        // The local key timeTableTypeID is unboxed as int while wawiID is unboxed
                        // as long, so the two id columns need different stored types.
                        artikel.ID = (int)reader["timeTableTypeID"];
                        artikel.WawiID = (long)reader["wawiID"];
                        artikel.Name = (string)reader["timeTableType"];
                        artikel.ArtikelNummer = (string)reader["artikelnummer"];
                        artikel.IsEnabled = (bool)reader["isEnabled"];
                        // Only this reader fills IsOutOfOffice; articles from
                        // GetPPRelevanteArtikel keep the property's default.
                        artikel.IsOutOfOffice = (bool)reader["isOutOfOffice"];
                        z++;

                        result.Add(artikel);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("GetArtikel", ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        /// <summary>
        /// Liste der PP-relevanten Artikel aus der WaWi zurückgeben
        /// </summary>
        public static List<Data.Artikel> GetPPRelevanteArtikel(string wawiConnectionString)
        {
            // Builds Artikel objects from WaWi articles, with ID left at its default and IsEnabled
            // set to true for every returned article. Failures are logged and rethrown as
            // SystemException.
            var result = new List<Data.Artikel>();

            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(wawiConnectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_WAWI_GET_ALL_ARTIKEL_WITH_PP_RELEVANT;

                conn.Open();
                var reader = cmd.ExecuteReader();

                Data.Artikel artikel = null;
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        artikel = new Data.Artikel();
                        // The WaWi ID is unboxed as int and widened to WawiID, the value the
                        // article writers send as @WAWI_ID.
                        artikel.WawiID = (int)reader["ID"];
                        artikel.Name = (string)reader["Bezeichnungkurz"];
                        artikel.ArtikelNummer = (string)reader["Artikelnummer"];
                        artikel.IsEnabled = true;
                        z++;

                        result.Add(artikel);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("GetPPRelevanteArtikel", ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        /// <summary>
        /// Alle Artikel Deaktivieren die nicht vorhanden sind
        /// </summary>
        public static bool DeaktivierenArtikel(List<Data.Artikel> deaktivierenArtikel)
        {
            // Sets isEnabled to false on the imported types matching each WawiID, in one
            // transaction. The rows stay in the table, so GetArtikel still returns them. Returns
            // false after a rollback.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var artikel in deaktivierenArtikel)
                    {

                        cmd.CommandText = SQL_DEAKTIVIERE_ARTIKEL;

                        cmd.Parameters.Clear();

                        cmd.Parameters.Add("@WAWI_ID", System.Data.SqlDbType.Int).Value = artikel.WawiID;
                        // Always false; the IsEnabled value of the passed object is not used.
                        cmd.Parameters.Add("@AKTIV", System.Data.SqlDbType.Bit).Value = false;

                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Alle Artikel updaten
        /// </summary>
        public static bool UpdateArtikel(List<Data.Artikel> updateArtikel)
        {
            // Rewrites name, article number and isEnabled of imported types matched by WawiID.
            // Returns true only when the whole list commits.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var artikel in updateArtikel)
                    {

                        cmd.CommandText = SQL_UPDATE_ARTIKEL;

                        cmd.Parameters.Clear();

                        cmd.Parameters.Add("@WAWI_ID", System.Data.SqlDbType.Int).Value = artikel.WawiID;
                        cmd.Parameters.Add("@BEZEICHNUNG", System.Data.SqlDbType.VarChar).Value = artikel.Name;
                        cmd.Parameters.Add("@ARTIKEL_NR", System.Data.SqlDbType.VarChar).Value = artikel.ArtikelNummer;
                        cmd.Parameters.Add("@AKTIV", System.Data.SqlDbType.Bit).Value = artikel.IsEnabled;

                        AddTrackingDataUpdate(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Alle neuen Artikel einfügen
        /// </summary>
        public static bool InsertArtikel(List<Data.Artikel> insertArtikel)
        {
            // Inserts each article as an imported, visible custom type. The rows are then found by
            // GetArtikel and by the update and deactivate statements through isWawiImported = 1.
            bool isSuccessfull = false;

            using (SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                SqlCommand cmd = new SqlCommand();
                cmd.CommandTimeout = MyCommandTimeout;
                SqlTransaction tra = conn.BeginTransaction("X");
                cmd.Connection = conn;
                cmd.Transaction = tra;

                try
                {
                    foreach (var artikel in insertArtikel)
                    {

                        cmd.CommandText = SQL_INSERT_ARTIKEL;

                        cmd.Parameters.Clear();

                        cmd.Parameters.Add("@WAWI_ID", System.Data.SqlDbType.Int).Value = artikel.WawiID;
                        cmd.Parameters.Add("@BEZEICHNUNG", System.Data.SqlDbType.VarChar).Value = artikel.Name;
                        cmd.Parameters.Add("@ARTIKEL_NR", System.Data.SqlDbType.VarChar).Value = artikel.ArtikelNummer;
                        cmd.Parameters.Add("@AKTIV", System.Data.SqlDbType.Bit).Value = artikel.IsEnabled;

                        AddTrackingDataInsert(cmd);

                        cmd.ExecuteNonQuery();
                    }

                    tra.Commit();

                    isSuccessfull = true;
                }
                catch (Exception ex)
                {
                    try
                    {
                        AppLogManager.Error(ex, "Rollback ...", LogAppModul.Wawi_Sync);
                        tra.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        AppLogManager.Error(ex2, LogAppModul.Wawi_Sync);
                    }
                }
                finally
                {
                    conn.Close();
                }
            }

            return isSuccessfull;
        }

        /// <summary>
        /// Ermittle alle exportierten Zeitbuchungen als Liste
        /// </summary>
        public static List<ZeitbuchungWawi> ErmittleAlleExportiertenZeitbuchungen(string wawiConnectionString)
        {
            // Unlike the other readers, a failure here is only logged. The method then returns the
            // rows read before the exception, or an empty list, and the caller cannot tell a
            // partial read from a complete one.
            var result = new List<ZeitbuchungWawi>();
            
            var cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            var conn = new SqlConnection(wawiConnectionString);

            try
            {
                cmd.Connection = conn;
                cmd.CommandText = SQL_WAWI_SELECT_ZEITBUCHUNGEN;

                conn.Open();
                var reader = cmd.ExecuteReader();

                ZeitbuchungWawi zeitbuchung = null;
                if (reader.HasRows)
                {
                    int z = 0;
                    while (reader.Read())
                    {
                        zeitbuchung = new ZeitbuchungWawi();
                        zeitbuchung.id = (ulong)(long)reader["id"];
                        zeitbuchung.vonId = (ulong)(long)reader["timestampIdVon"];
                        zeitbuchung.von = (DateTimeOffset)reader["timestampVon"];
                        zeitbuchung.bisId = (ulong)(long)reader["timestampIdBis"];
                        zeitbuchung.bis = (DateTimeOffset)reader["timestampBis"];
                        zeitbuchung.mitarbeiterId = (ulong)(long)reader["mitarbeiterId"];
                        zeitbuchung.zeittypId = (int)reader["typeId"];
                        zeitbuchung.projektId = (int)reader["projektId"];
                        zeitbuchung.kundeId = (ulong)(long)reader["kundeId"];
                        zeitbuchung.kommentar = (string)reader["kommentar"];
                        zeitbuchung.wawiIdArtikel = (ulong)(long)reader["wawiIdArtikel"];
                        zeitbuchung.wawiIdKunde = (ulong)(long)reader["wawiIdKunde"];
                        zeitbuchung.abgerechnet = (bool)reader["abgerechnet"];

                        // timeAbrechnungId is the local TimeAbrechnung id written by
                        // ZeitbuchungenSyncZEWawi, and it is the value ZeitbuchungenSyncWawiZE
                        // sends as @ID.
                        zeitbuchung.timeAbrechnungId = (long)reader["timeAbrechnungId"];

                        // SQL_WAWI_ZEITBUCHUNG_EXPORTIEREN inserts the billing columns as NULL, so
                        // each one is compared with DBNull.Value and mapped to null. Casting
                        // DBNull directly would throw InvalidCastException.
                        var abgerechnetTyp = reader["abgerechnetTyp"];
                        if (abgerechnetTyp != DBNull.Value)
                            zeitbuchung.abgerechnetTyp = (int)abgerechnetTyp;
                        else
                            zeitbuchung.abgerechnetTyp = null;

                        // mitarbeiter has no DBNull check, so a NULL there makes the cast throw
                        // and ends the read.
                        zeitbuchung.mitarbeiter = (string)reader["mitarbeiter"];


                        var abgerechnetKonto = reader["abgerechnetKonto"];
                        if (abgerechnetKonto != DBNull.Value)
                            zeitbuchung.abgerechnetKonto = (int)abgerechnetKonto;
                        else
                            zeitbuchung.abgerechnetKonto = null;

                        var abgerechnetPositionId = reader["abgerechnetPositionId"];
                        if (abgerechnetPositionId != DBNull.Value)
                            zeitbuchung.abgerechnetPositionId = (int)abgerechnetPositionId;
                        else
                            zeitbuchung.abgerechnetPositionId = null;

                        var abgerechnetBelegId = reader["abgerechnetBelegId"];
                        if (abgerechnetBelegId != DBNull.Value)
                            zeitbuchung.abgerechnetBelegId = (int)abgerechnetBelegId;
                        else
                            zeitbuchung.abgerechnetBelegId = null;

                        var abgerechnetDatum = reader["abgerechnetDatum"];
                        // abgerechnetDatum is unboxed as DateTime, not DateTimeOffset like the
                        // timestamp columns, so it needs a plain date/time column type.
                        if (abgerechnetDatum != DBNull.Value)
                            zeitbuchung.abgerechnetDatum = (DateTime)abgerechnetDatum;
                        else
                            zeitbuchung.abgerechnetDatum = null;

                        z++;

                        result.Add(zeitbuchung);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
            finally
            {
                conn.Close();
            }

            return result;
        }
    }
}
