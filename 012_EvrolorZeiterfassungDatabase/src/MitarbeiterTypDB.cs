/*
 * Assigns time types, passed as Artikel objects, to an employee and withdraws such assignments in
 * the Time_User_Type table. Each of the two methods opens a connection, starts one transaction and
 * reuses a single SqlCommand for every list entry. Either all rows for the call are written or,
 * after an error, all are rolled back. Removal is a soft delete that sets deleted = 1 and records
 * who changed the row and when. Tracking values come from the BaseDB helpers, and failures surface
 * as the project's SystemException.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Evrolor.Zeiterfassung.Data;
using System.Data.SqlClient;
using Evrolor.Zeiterfassung.Data.Exceptions;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;

namespace Evrolor.Zeiterfassung.Database
{
    public class MitarbeiterTypDB : BaseDB
    {
        #region Datenbank SQL-Stringkonstanten

        /// <summary>
        /// The four tracking parameters are not added in this class, so AddTrackingDataInsert has
        /// to supply them before the statement can run.
        /// </summary>
        public const string SQL_TYPE_MITARBEITER_ZUORDNEN =
            "INSERT INTO Time_User_Type (userId, typeId, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) "
            + "VALUES (@USR_ID, @TYPE_ID, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";

        /// <summary>
        /// There is no deleted filter, so withdrawing an already removed assignment rewrites its
        /// change user and date again.
        /// </summary>
        public const string SQL_TYPEN_MITARBEITER_ZUORDNUNG_ENTFERNEN =
            "UPDATE Time_User_Type SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM "
            + "WHERE userId = @USR_ID AND typeId = @TYPE_ID";
        #endregion

        public static bool TypenMitarbeiterZuordnen(Mitarbeiter mitarbeiter, List<Artikel> typenZuordnen)
        {
            bool result = false;
            
            using (SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // Opened outside the try, so a failure to connect propagates unwrapped, unlogged
                // and without a rollback.
                DBConnection.Open();

                SqlTransaction sqlTransaction = DBConnection.BeginTransaction("X");
                try
                {
                    SqlCommand command = new SqlCommand();
                    command.CommandTimeout = MyCommandTimeout;
                    command.Connection = DBConnection;
                    // SqlClient rejects commands on a connection with a pending local transaction
                    // unless the command is enlisted in that transaction.
                    command.Transaction = sqlTransaction;
                    
                    // Zuordnungen eintragen
                    foreach (Artikel aktArtikel in typenZuordnen)
                    {
                        command.CommandText = SQL_TYPE_MITARBEITER_ZUORDNEN;
                        // The command is reused across iterations, so old parameters are cleared
                        // before this row's values are added.
                        command.Parameters.Clear();
                        command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = mitarbeiter.ID;
                        command.Parameters.Add("@TYPE_ID", SqlDbType.Int).Value = aktArtikel.ID;
                        AddTrackingDataInsert(command);
                        command.ExecuteNonQuery();
                    }
                    // With an empty list nothing is executed, the empty transaction commits and
                    // the method returns true.
                    sqlTransaction.Commit();
                    // Set only after the commit; every failure path throws instead, so callers
                    // never receive false.
                    result = true;
                }
                catch (Exception e)
                {
                    // Rollback can itself fail, for example on a broken connection; that error is
                    // only logged, so the original exception is the one rethrown.
                    try
                    {
                        AppLogManager.Error(e, "Rollback aller Typenzuordnungen am Mitarbeiter '" + mitarbeiter.ID.ToString() + "' ...");
                        sqlTransaction.Rollback();
                    }
                    catch (Exception ew)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ew.GetType());
                        Console.WriteLine("  Message: {0}", ew.Message);
                        AppLogManager.Error(ew);
                    }
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("FehlerDbInsertTypenzuordnung", e);
                }
                finally
                {
                    DBConnection.Close();
                }
            }
            return result;
        }

        public static bool MitarbeiterTypenNichtZuordnen(Mitarbeiter mitarbeiter, List<Artikel> typenNichtZuordnen)
        {
            bool result = false;
            
            using (SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                DBConnection.Open();

                SqlCommand command = new SqlCommand();
                command.CommandTimeout = MyCommandTimeout;
                SqlTransaction sqlTransaction = DBConnection.BeginTransaction("X");

                command.Connection = DBConnection;
                command.Transaction = sqlTransaction;
                
                try
                {
                    foreach (Artikel aktArtikel in typenNichtZuordnen)
                    {
                        command.CommandText = SQL_TYPEN_MITARBEITER_ZUORDNUNG_ENTFERNEN;
                        command.Parameters.Clear();
                        command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = mitarbeiter.ID;
                        command.Parameters.Add("@TYPE_ID", SqlDbType.Int).Value = aktArtikel.ID;
                        // Adds the change user and change date parameters that the UPDATE names.
                        AddTrackingDataUpdate(command);
                        command.ExecuteNonQuery();
                    }
                    sqlTransaction.Commit();
                    result = true;
                }
                catch (Exception e)
                {
                    try
                    {
                        AppLogManager.Error(e, "Rollback der Löschung aller Typzuordnungen am Mitarbeiter '" + mitarbeiter.ID.ToString() + "' ...");
                        sqlTransaction.Rollback();
                    }
                    catch (Exception ew)
                    {
                        AppLogManager.Error(ew);
                    }
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("FehlerDbInsertTypenzuordnung", e);
                }
                finally
                {
                    DBConnection.Close();
                }
            }
            return result;
        }
    }
}
