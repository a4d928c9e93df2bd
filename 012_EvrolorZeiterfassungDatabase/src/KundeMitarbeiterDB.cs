/*
 * Reads and maintains the links between Kunde and Mitarbeiter records in Time_Kunde_User. A link
 * is switched off by setting deleted = 1, not by deleting the row. The read methods each open
 * their own connection and run one parameterized select that skips deleted rows and non-positive
 * ids. They either return the raw ids or load each id as an object through KundenDB or
 * MitarbeiterDB, dropping ids that load as null. The two write methods run one statement per list
 * entry inside a single transaction, so a list is stored completely or not at all. Every failure
 * is logged and rethrown wrapped in the project's SystemException.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;

namespace Evrolor.Zeiterfassung.Database
{
    public class KundeMitarbeiterDB : BaseDB
    {
        public KundeMitarbeiterDB() : base() { }

        public const string SQL_SELECT_MITARBEITER_ZUGEORDNETE_KUNDEN = "SELECT kundeId FROM Time_Kunde_User WHERE Time_Kunde_User.kundeId > 0 AND Time_Kunde_User.UserId = @USR_ID AND Time_Kunde_User.deleted = 0";
        public const string SQL_SELECT_KUNDEN_ZUGEORDNETE_MITARBEITER = "SELECT UserId FROM Time_Kunde_User WHERE Time_Kunde_User.UserId > 0 AND Time_Kunde_User.kundeId = @KD_ID AND Time_Kunde_User.deleted = 0";
        /// <summary>
        /// No existing row is looked up before this insert, so each call writes one new row per
        /// list entry whether or not the pair is already linked.
        /// </summary>
        public const string SQL_MITARBEITER_KUNDE_ZUORDNEN = "INSERT INTO Time_Kunde_User (kundeId, UserId, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@KD_ID, @USER_ID, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";
        /// <summary>
        /// Only rows still active (deleted = 0) are touched, so removing a link a second time
        /// changes no row and keeps the first removal's geaendertUserID and geaendertAm.
        /// </summary>
        public const string SQL_MITARBEITER_KUNDE_ZUORDNUNG_ENTFERNEN = "UPDATE Time_Kunde_User SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE deleted = 0 AND kundeId = @KD_ID AND UserId = @USR_ID";

        /// <summary>
        /// Returns the Kunde objects linked to the given Mitarbeiter. One extra KundenDB.GetKunde
        /// lookup runs per linked row while the reader is still open, and a link whose Kunde loads
        /// as null is silently dropped. Returns an empty list when no link exists.
        /// </summary>
        public static List<Kunde> ErmittleMitarbeiterZugeordneteKunden(Mitarbeiter mitarbeiter)
        {
            List<Kunde> myResult = new List<Kunde>();

            SqlCommand myCommand = new SqlCommand
            {
                CommandTimeout = MyCommandTimeout
            };
            SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                myCommand.Connection = myConn;

                myCommand.CommandText = SQL_SELECT_MITARBEITER_ZUGEORDNETE_KUNDEN;
                myCommand.Parameters.Add("@USR_ID", System.Data.SqlDbType.BigInt).Value = mitarbeiter.ID;
                myConn.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                if (myReader.HasRows == true)
                {
                    while (myReader.Read())
                    {
                        Kunde myKunde;
                        // The boxed column value is unboxed as Int64 first, because a direct cast
                        // of a boxed long to ulong throws InvalidCastException. This also means
                        // kundeId must come back as a bigint; for example, a stored 42 becomes
                        // 42UL.
                        ulong myKundeId = (ulong)(Int64)myReader["kundeId"];
                        myKunde = Database.KundenDB.GetKunde(myKundeId);

                        if (myKunde != null)
                        {
                            myResult.Add(myKunde);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Any failure, including one thrown inside GetKunde, is logged and rethrown
                // wrapped with a method-name key, and the original exception is kept as the inner
                // exception.
                AppLogManager.Error(e);
                throw new SystemException("ErmittleMitarbeiterZugeordneteKunden", e);
            }
            finally
            {
                // Runs on success and failure alike, because the connection is not wrapped in a
                // using block.
                myConn.Close();
            }

            return myResult;
        }

        /// <summary>
        /// Runs the same query as ErmittleMitarbeiterZugeordneteKunden but returns the raw kundeId
        /// values without loading each Kunde. It therefore needs no further lookups and also
        /// returns ids whose Kunde would load as null.
        /// </summary>
        public static List<ulong> ErmittleMitarbeiterZugeordneteKundenID(ulong mitarbeiterId)
        {
            List<ulong> myResult = new List<ulong>();

            SqlCommand myCommand = new SqlCommand
            {
                CommandTimeout = MyCommandTimeout
            };
            SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                myCommand.Connection = myConn;

                myCommand.CommandText = SQL_SELECT_MITARBEITER_ZUGEORDNETE_KUNDEN;
                myCommand.Parameters.Add("@USR_ID", System.Data.SqlDbType.BigInt).Value = mitarbeiterId;
                myConn.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                if (myReader.HasRows == true)
                {
                    while (myReader.Read())
                    {
                        ulong myKundeId = (ulong)(Int64)myReader["kundeId"];
                        myResult.Add(myKundeId);
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new SystemException("ErmittleMitarbeiterZugeordneteKunden", e);
            }
            finally
            {
                myConn.Close();
            }

            return myResult;
        }

        /// <summary>
        /// Returns the Mitarbeiter linked to the given Kunde by reading UserId values and loading
        /// each through MitarbeiterDB.GetMitarbeiter. Entries that load as null are skipped, and an
        /// empty list means no active link.
        /// </summary>
        public static List<Mitarbeiter> ErmittleKundenZugeordneteMitarbeiter(Kunde kunde)
        {
            List<Mitarbeiter> myResult = new List<Mitarbeiter>();

            SqlCommand myCommand = new SqlCommand
            {
                CommandTimeout = MyCommandTimeout
            };
            SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                myCommand.Connection = myConn;

                myCommand.CommandText = SQL_SELECT_KUNDEN_ZUGEORDNETE_MITARBEITER;
                myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = (ulong)kunde.ID;
                myConn.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                if (myReader.HasRows == true)
                {
                    while (myReader.Read())
                    {
                        Mitarbeiter myMitarbeiter;
                        // The select returns UserId, and the reader's name lookup falls back to a
                        // case-insensitive match, so "userID" finds it. The value must again be a
                        // bigint for the Int64 unbox.
                        ulong myUserId = (ulong)(Int64)myReader["userID"];
                        myMitarbeiter = Database.MitarbeiterDB.GetMitarbeiter(myUserId);

                        if (myMitarbeiter != null)
                        {
                            myResult.Add(myMitarbeiter);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new SystemException("ErmittleKundenZugeordneteMitarbeiter", e);
            }
            finally
            {
                myConn.Close();
            }

            return myResult;
        }
        /// <summary>
        /// Adds one link row per Mitarbeiter in the list for the given Kunde, all inside one
        /// transaction on one connection. Returns true after the commit; any failure rolls back
        /// every insert of this call and surfaces as an exception instead of false. An empty list
        /// commits an empty transaction and still returns true.
        /// </summary>
        public static bool MitarbeiterKundeZuordnen(Kunde kunde, List<Mitarbeiter> mitarbeiterZuordnen)
        {
            bool myResult = false;

            using (SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                myConn.Open();

                SqlCommand myCommand = new SqlCommand
                {
                    CommandTimeout = MyCommandTimeout
                };

                // Start a local transaction
                SqlTransaction myTrx = myConn.BeginTransaction("X");

                // Enlist a command in the current transaction
                myCommand.Connection = myConn;
                // SqlClient refuses to execute a command on a connection with a pending local
                // transaction unless the command's Transaction property is set, so this enlistment
                // is required.
                myCommand.Transaction = myTrx;

                try
                {
                    // Einfügen der neuen Verbindungen
                    foreach (Mitarbeiter mitarbeiter in mitarbeiterZuordnen)
                    {
                        myCommand.CommandText = SQL_MITARBEITER_KUNDE_ZUORDNEN;
                        // The one command object is reused for every entry, so the previous
                        // iteration's parameters are cleared before binding new ones; otherwise
                        // the same names would be added twice.
                        myCommand.Parameters.Clear();
                        myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = kunde.ID;
                        myCommand.Parameters.Add("@USER_ID", System.Data.SqlDbType.BigInt).Value = (Int64)mitarbeiter.ID;

                        // The insert also expects @ERSTELLT_USER_ID, @ERSTELLT_DATUM,
                        // @GEAENDERT_USER_ID and @GEAENDERT_DATUM. These are left to this BaseDB
                        // helper, which must run after Clear.
                        AddTrackingDataInsert(myCommand);

                        myCommand.ExecuteNonQuery();
                    }

                    // Commit happens only after every insert succeeded; an exception in any
                    // iteration skips it and goes to the rollback below.
                    myTrx.Commit();
                    myResult = true;
                }
                catch (Exception e)
                {
                    AppLogManager.Error(e);

                    try
                    {
                        AppLogManager.Error(e, "Rollback aller Mitarbeiterzuordnungen am Kunde '" + kunde.ID.ToString() + "' ...");
                        // A rollback failure is caught separately and only written to the console,
                        // so the original exception is the one rethrown below.
                        myTrx.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ex2.GetType());
                        Console.WriteLine("  Message: {0}", ex2.Message);
                    }

                    AppLogManager.Error(e);
                    throw new SystemException("MitarbeiterKundeZuordnen", e);
                }
                finally
                {
                    myConn.Close();
                }
            }

            return myResult;
        }

        /// <summary>
        /// Soft-deletes the link between the given Kunde and each listed Mitarbeiter within one
        /// transaction. A Mitarbeiter without an active link matches no row, which is not an error.
        /// Returns true after commit and throws after rolling back on any failure.
        /// </summary>
        public static bool MitarbeiterKundenNichtZuordnen(Kunde kunde, List<Mitarbeiter> mitarbeiterNichtZuordnen)
        {
            bool myResult = false;

            using (SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                myConn.Open();

                // Start a local transaction
                SqlTransaction myTrx = myConn.BeginTransaction("X");

                // Lösch des bisherigen Verknüpfungen
                try
                {
                    // The command is created inside the try, so even a failure while building it
                    // leads to the rollback path.
                    SqlCommand myCommand = new SqlCommand
                    {
                        CommandTimeout = MyCommandTimeout,
                        Connection = myConn,
                        Transaction = myTrx
                    };

                    foreach (Mitarbeiter mitarbeiter in mitarbeiterNichtZuordnen)
                    {
                        myCommand.CommandText = SQL_MITARBEITER_KUNDE_ZUORDNUNG_ENTFERNEN;
                        myCommand.Parameters.Clear();
                        myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.Int).Value = kunde.ID;
                        myCommand.Parameters.Add("@USR_ID", System.Data.SqlDbType.Int).Value = (Int64)mitarbeiter.ID;

                        // The update's @GEAENDERT_USER_ID and @GEAENDERT_DATUM values are left to
                        // this BaseDB helper, called after Clear so each execution gets a fresh
                        // set.
                        AddTrackingDataUpdate(myCommand);

                        myCommand.ExecuteNonQuery();
                    }

                    myTrx.Commit();
                    myResult = true;
                }
                catch (Exception e)
                {
                    AppLogManager.Error(e);

                    try
                    {
                        AppLogManager.Error(e, "Rollback aller Löschungen der Projektzuordnungen am Kunde '" + kunde.ID.ToString() + "' ...");
                        myTrx.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ex2.GetType());
                        Console.WriteLine("  Message: {0}", ex2.Message);
                    }

                    AppLogManager.Error(e);
                    throw new SystemException("FehlerDbInsertKundenzuordnung", e);
                }
                finally
                {
                    myConn.Close();
                }
            }

            return myResult;
        }


    }
}
