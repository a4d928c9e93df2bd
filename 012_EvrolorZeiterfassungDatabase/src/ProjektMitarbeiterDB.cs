/*
 * Manages which employees are assigned to a project through the Time_Projekt_User table: it lists
 * current assignments, adds new ones and soft-deletes existing ones. The read path loads each
 * assigned user id and then fetches the full Mitarbeiter through MitarbeiterDB.GetMitarbeiter, one
 * call per row. Both write methods use one connection, one transaction and one reused command
 * across the list. They commit only after every row has succeeded and roll back otherwise.
 * Tracking columns are filled by the BaseDB helpers, and failures are logged and rethrown as the
 * project's SystemException.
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
    public class ProjektMitarbeiterDB : BaseDB
    {
        #region Datenbank SQL-Stringkonstanten

        /// <summary>
        /// Rows marked deleted = 1 by the removal statement are excluded, so withdrawn assignments
        /// disappear from the list.
        /// </summary>
        public const string SQL_SELECT_PROJEKT_ZUGEORDNETE_MITARBEITER =
            "SELECT * FROM Time_Projekt_User WHERE projektId = @PRJ_ID AND deleted = 0";

        /// <summary>
        /// Inserts without looking at existing rows, so assigning an employee again after removal
        /// adds a new row next to the soft-deleted one.
        /// </summary>
        public const string SQL_MITARBEITER_PROJEKT_ZUORDNEN =
            "INSERT INTO Time_Projekt_User (projektId, userId, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) "
            + "VALUES (@PRJ_ID, @USR_ID, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";

        public const string SQL_MITARBEITER_PROJEKT_ZUORDNUNG_ENTFERNEN =
            "UPDATE Time_Projekt_User SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM "
            + "WHERE projektId = @PRJ_ID AND userId = @USR_ID";
        #endregion

        /// <summary>
        /// Returns an empty list, not null, when the project has no active assignments.
        /// </summary>
        public static List<Mitarbeiter> ErmittleZugeordneteMitarbeiter(Projekt projekt)
        {
            List<Mitarbeiter> mitarbeiter = new List<Mitarbeiter>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = DBConnection;

                command.CommandText = SQL_SELECT_PROJEKT_ZUGEORDNETE_MITARBEITER;
                command.Parameters.Add("@PRJ_ID", SqlDbType.BigInt).Value = projekt.Id;
                DBConnection.Open();
                SqlDataReader reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Mitarbeiter aktMitarbeiter = null;
                        // The user id is read as a long and converted to ulong for the lookup; a
                        // NULL userID fails the cast and ends in the wrapped exception.
                        long userId = (long)reader["userID"];
                        // Runs while this reader is still open; an exception from the lookup is
                        // caught and wrapped just like a query failure.
                        aktMitarbeiter = MitarbeiterDB.GetMitarbeiter((ulong)userId);
                        // Users the lookup does not return are skipped, so the list can be shorter
                        // than the number of assignment rows. Example: three rows where one lookup
                        // yields null give a list of two.
                        if (aktMitarbeiter != null)
                        {
                            mitarbeiter.Add(aktMitarbeiter);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("FehlerDbGetZugeordneteMitarbeiter", e);
            }
            finally
            {
                // Closes the connection whether the read succeeded or not.
                DBConnection.Close();
            }
            return mitarbeiter;
        }

        public static bool MitarbeiterProjektNichtZuordnen(Projekt projekt, List<Mitarbeiter> mitarbeiterNichtZuordnen)
        {
            bool result = false;
            
            using (SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                DBConnection.Open();

                SqlCommand command = new SqlCommand();
                command.CommandTimeout = MyCommandTimeout;
                // Created after Open, since a transaction needs an open connection; the command is
                // enlisted in it so every UPDATE in the loop shares it.
                SqlTransaction sqlTransaction = DBConnection.BeginTransaction("X");

                command.Connection = DBConnection;
                command.Transaction = sqlTransaction;
                
                try
                {
                    foreach (Mitarbeiter aktMitarbeiter in mitarbeiterNichtZuordnen)
                    {
                        command.CommandText = SQL_MITARBEITER_PROJEKT_ZUORDNUNG_ENTFERNEN;
                        // Cleared each time because the same command object carries all
                        // iterations.
                        command.Parameters.Clear();
                        command.Parameters.Add("@PRJ_ID", SqlDbType.Int).Value = projekt.Id;
                        command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = aktMitarbeiter.ID;
                        AddTrackingDataUpdate(command);
                        command.ExecuteNonQuery();
                    }
                    // Reached only when every UPDATE has run; an empty list commits nothing and
                    // returns true.
                    sqlTransaction.Commit();
                    result = true;
                }
                catch (Exception e)
                {
                    // A failed rollback is logged and swallowed so that the original exception is
                    // still the one rethrown.
                    try
                    {
                        AppLogManager.Error(e, "Rollback der Löschung aller Mitarbeiterzuordnungen am Projekt '" + projekt.Id.ToString() + "' ...");
                        sqlTransaction.Rollback();
                    }
                    catch (Exception ew)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ew.GetType());
                        Console.WriteLine("  Message: {0}", ew.Message);
                        AppLogManager.Error(ew);
                    }
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("FehlerDbInsertProjektzuordnungMitarbeiter", e);
                }
                finally
                {
                    DBConnection.Close();
                }
            }
            return result;
        }

        public static bool MitarbeiterProjektZuordnen(Projekt projekt, List<Mitarbeiter> mitarbeiterZuordnen)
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
                    // Zuordnungen eintragen
                    foreach (Mitarbeiter aktMitarbeiter in mitarbeiterZuordnen)
                    {
                        command.CommandText = SQL_MITARBEITER_PROJEKT_ZUORDNEN;
                        command.Parameters.Clear();
                        command.Parameters.Add("@PRJ_ID", SqlDbType.Int).Value = projekt.Id;
                        command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = aktMitarbeiter.ID;
                        // Supplies the creation and change user and date parameters that the
                        // INSERT names.
                        AddTrackingDataInsert(command);
                        command.ExecuteNonQuery();
                    }
                    // All inserts become visible together; a failure on, say, the third employee
                    // undoes the first two as well.
                    sqlTransaction.Commit();
                    result = true;
                }
                catch (Exception e)
                {
                    try
                    {
                        AppLogManager.Error(e, "Rollback aller Mitarbeiterzuordnungen am Projekt '" + projekt.Id.ToString() + "' ...");
                        sqlTransaction.Rollback();
                    }
                    catch (Exception ew)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ew.GetType());
                        Console.WriteLine("  Message: {0}", ew.Message);
                        AppLogManager.Error(ew);
                    }
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("FehlerDbInsertProjektzuordnungMitarbeiter", e);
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
