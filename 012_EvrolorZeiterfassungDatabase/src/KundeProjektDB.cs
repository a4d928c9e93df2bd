/*
 * Reads and maintains the links between a Kunde and its Projekt records in Time_Kunde_Projekt,
 * where removing a link sets deleted = 1 instead of deleting the row. The read method opens its
 * own connection, selects the active projektId values for one Kunde, loads each through
 * ProjektDB.GetProjekt and keeps only active projects. The two write methods loop over a list of
 * projects inside one transaction. They reuse one command whose parameters are cleared and rebound
 * per entry, and commit once at the end. Any failure is logged, the transaction rolled back, and
 * the error rethrown as the project's SystemException.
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
    public class KundeProjektDB : BaseDB
    {
        public KundeProjektDB() : base() { }

        /// <summary>
        /// Filters on deleted = 0 and projektId &gt; 0, so removed links and non-positive ids never
        /// reach the project lookup.
        /// </summary>
        public const string SQL_SELECT_KUNDEN_ZUGEORDNETE_PROJEKTE = "SELECT projektId FROM Time_Kunde_Projekt WHERE Time_Kunde_Projekt.projektId > 0 AND Time_Kunde_Projekt.kundeId = @KD_ID AND Time_Kunde_Projekt.deleted = 0";
        public const string SQL_PROJEKT_KUNDE_ZUORDNEN = "INSERT INTO Time_Kunde_Projekt (kundeId, projektId, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@KD_ID, @PRJ_ID, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";
        /// <summary>
        /// Unlike the select, this update has no deleted = 0 condition, so removing an already
        /// removed link stamps it again with the current change user and time.
        /// </summary>
        public const string SQL_PROJEKT_KUNDE_ZUORDNUNG_ENTFERNEN = "UPDATE Time_Kunde_Projekt SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE kundeId = @KD_ID AND projektId = @PRJ_ID";

        /// <summary>
        /// Returns the active projects linked to the given Kunde; a linked project whose Aktiv flag
        /// is false is left out, although its link row stays active. Returns an empty list when
        /// nothing is linked.
        /// </summary>
        public static List<Projekt> ErmittleZugeordneteProjekte(Kunde kunde)
        {
            List<Projekt> myResult = new List<Projekt>();

            SqlCommand myCommand = new SqlCommand
            {
                CommandTimeout = MyCommandTimeout
            };
            SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                myCommand.Connection = myConn;

                myCommand.CommandText = SQL_SELECT_KUNDEN_ZUGEORDNETE_PROJEKTE;
                myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = kunde.ID;
                myConn.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                if (myReader.HasRows == true)
                {
                    while (myReader.Read())
                    {
                        Projekt myProjekt;
                        // projektId is unboxed straight to int, so the column must hold a 32-bit
                        // integer; a bigint value here would make the cast throw
                        // InvalidCastException.
                        int myProjektId = (int)myReader["projektId"];
                        myProjekt = Database.ProjektDB.GetProjekt(myProjektId);

                        // Inactive projects are excluded only here, since the select reads the
                        // link table alone and knows nothing of a project's state.
                        if (myProjekt.Aktiv)
                        {
                            myResult.Add(myProjekt);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                // Failures from the query or from GetProjekt end up here and are rethrown wrapped,
                // while the finally below still closes the connection.
                throw new SystemException("FehlerDbGetZugeordneteProjekte", e);
            }
            finally
            {
                myConn.Close();
            }

            return myResult;
        }
        /// <summary>
        /// Inserts one link row per project for the given Kunde in a single transaction, so either
        /// all listed projects get linked or none. Returns true after commit; an empty list commits
        /// nothing and returns true, and any error ends in a rollback and an exception.
        /// </summary>
        public static bool ProjekteKundenZuordnen(Kunde kunde, List<Projekt> projekteZuordnen)
        {
            bool myResult = false;

            using (SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                myConn.Open();

                // Start a local transaction
                SqlTransaction myTrx = myConn.BeginTransaction("X");

                // Einfügen der neuen Verbindungen
                try
                {
                    SqlCommand myCommand = new SqlCommand
                    {
                        CommandTimeout = MyCommandTimeout,
                        Connection = myConn,
                        Transaction = myTrx
                    };

                    foreach (Projekt projekt in projekteZuordnen)
                    {
                        myCommand.CommandText = SQL_PROJEKT_KUNDE_ZUORDNEN;
                        // Clearing is required because the same command is reused for every
                        // project; the tracking parameters added below are cleared and rebuilt
                        // too.
                        myCommand.Parameters.Clear();
                        myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.Int).Value = kunde.ID;
                        myCommand.Parameters.Add("@PRJ_ID", System.Data.SqlDbType.Int).Value = (Int64)projekt.Id;

                        // The insert's @ERSTELLT_... and @GEAENDERT_... parameters are left to
                        // this BaseDB helper, called after Clear so each execution gets a fresh
                        // set.
                        AddTrackingDataInsert(myCommand);

                        myCommand.ExecuteNonQuery();
                    }

                    // Reached only when every insert in the loop succeeded.
                    myTrx.Commit();
                    myResult = true;
                }
                catch (Exception e)
                {
                    AppLogManager.Error(e);

                    try
                    {
                        AppLogManager.Error(e, "Rollback aller Projektzuordnungen am Kunden '" + kunde.ID.ToString() + "' ...");
                        // If the rollback itself throws, that error is only printed to the console
                        // and the original exception is still rethrown.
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

        /// <summary>
        /// Marks the link of each listed project to the given Kunde as deleted within one
        /// transaction. A project with no link matches no row and causes no error. Returns true
        /// after commit, otherwise throws.
        /// </summary>
        public static bool ProjektKundenNichtZuordnen(Kunde kunde, List<Projekt> projekteNichtZuordnen)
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
                    SqlCommand myCommand = new SqlCommand
                    {
                        CommandTimeout = MyCommandTimeout,
                        Connection = myConn,
                        Transaction = myTrx
                    };

                    foreach (Projekt projekt in projekteNichtZuordnen)
                    {
                        myCommand.CommandText = SQL_PROJEKT_KUNDE_ZUORDNUNG_ENTFERNEN;
                        myCommand.Parameters.Clear();
                        myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.Int).Value = kunde.ID;
                        myCommand.Parameters.Add("@PRJ_ID", System.Data.SqlDbType.Int).Value = (Int64)projekt.Id;

                        // Supplies the change user and time the update writes, after Clear has
                        // removed the previous project's values.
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
                        AppLogManager.Error(e, "Rollback aller Löschungen der Projektzuordnungen am Kunden '" + kunde.ID.ToString() + "' ...");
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
