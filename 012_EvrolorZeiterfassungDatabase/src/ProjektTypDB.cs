/*
 * Links projects to time types, passed as Artikel objects, in the Time_Projekt_Type table and
 * reads those links in both directions. The two readers select only ids from non-deleted rows.
 * They resolve each id through ProjektDB.GetProjekt or ZeitTypDB.ErmittleArtikel, dropping entries
 * that resolve to null and, for projects, inactive ones. The two writers insert or soft-delete one
 * row per list entry inside a single transaction on one reused command, so a call applies either
 * all its rows or none. Every method logs failures and rethrows them as the project's
 * SystemException.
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
    public class ProjektTypDB : BaseDB
    {
        #region Datenbank SQL-Stringkonstanten

        /// <summary>
        /// The projektId &gt; 0 condition leaves out rows without a positive project id, and
        /// soft-deleted links are excluded.
        /// </summary>
        public const string SQL_SELECT_TYPE_ZUGEORDNETE_PROJEKTE =
            "SELECT projektId FROM Time_Projekt_Type WHERE Time_Projekt_Type.projektId > 0 AND Time_Projekt_Type.typeId = @TYPE_ID " +
            "AND Time_Projekt_Type.deleted = 0";

        /// <summary>
        /// Mirror of the query above: the type ids for one project, skipping ids of 0 or below and
        /// deleted links.
        /// </summary>
        public const string SQL_SELECT_PROJEKTE_ZUGEORDNETE_TYPE =
            "SELECT typeId FROM Time_Projekt_Type WHERE Time_Projekt_Type.typeId > 0 AND Time_Projekt_Type.projektId = @PRJ_ID AND Time_Projekt_Type.deleted = 0";

        public const string SQL_TYPE_PROJEKT_ZUORDNEN =
            "INSERT INTO Time_Projekt_Type (projektId, typeId, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) "
            + "VALUES (@PRJ_ID, @TYPE_ID, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";


        /// <summary>
        /// Unlike the removal statements of MitarbeiterTypDB and ProjektMitarbeiterDB, this one
        /// touches only links that are still active, so repeating a removal leaves the earlier
        /// change user and date unchanged.
        /// </summary>
        public const string SQL_TYPE_PROJEKTE_ZUORDNUNG_ENTFERNEN =
            "UPDATE Time_Projekt_Type SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM "
            + "WHERE deleted = 0 AND projektId = @PRJ_ID AND typeId = @TYPE_ID";
        #endregion

        /// <summary>
        /// Returns only active projects linked to the type, as an empty list when there are none.
        /// </summary>
        public static List<Projekt> ErmittleTypeZugeordneteProjekte(Artikel artikel)
        {
            List<Projekt> projektListe = new List<Projekt>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = DBConnection;

                command.CommandText = SQL_SELECT_TYPE_ZUGEORDNETE_PROJEKTE;
                command.Parameters.Add("@TYPE_ID", SqlDbType.Int).Value = artikel.ID;
                DBConnection.Open();
                SqlDataReader reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Projekt einProjekt = null;
                        // projektId is read as int, so the column must be int; a bigint or NULL
                        // value fails the cast and ends in the wrapped exception.
                        int projektId = (int)reader["projektId"];
                        einProjekt = ProjektDB.GetProjekt(projektId);
                        // Example: three linked ids where one project is inactive and one lookup
                        // returns null yield a list with one project.
                        if ((einProjekt != null) && (einProjekt.Aktiv))
                        {
                            projektListe.Add(einProjekt);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("ErmittleTypeZugeordneteProjekte", e);
            }
            finally
            {
                DBConnection.Close();
            }
            return projektListe;
        }

        /// <summary>
        /// Returns the time types linked to the project, skipping ids the lookup cannot resolve.
        /// </summary>
        public static List<Artikel> ErmittleProjekteZugeordneteType(Projekt projekt)
        {
            List<Artikel> ztypeliste = new List<Artikel>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = DBConnection;

                command.CommandText = SQL_SELECT_PROJEKTE_ZUGEORDNETE_TYPE;
                command.Parameters.Add("@PRJ_ID", SqlDbType.Int).Value = projekt.Id;
                DBConnection.Open();
                SqlDataReader reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Artikel zeittyp = null;
                        int typeId = (int)reader["typeId"];
                        // Each lookup happens while this reader is open, and its exceptions are
                        // caught and wrapped here as well.
                        zeittyp = ZeitTypDB.ErmittleArtikel(typeId, null);
                        if (zeittyp != null)
                        {
                            ztypeliste.Add(zeittyp);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("ErmittleProjekteZugeordneteType", e);
            }
            finally
            {
                // Closes the connection on every path, including after a wrapped exception.
                DBConnection.Close();
            }
            return ztypeliste;
        }
        
        public static bool TypenProjektZuordnen(Projekt projekt, List<Artikel> typenZuordnen)
        {
            bool result = false;
            
            using (SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                DBConnection.Open();

                SqlCommand command = new SqlCommand();
                command.CommandTimeout = MyCommandTimeout;
                // The transaction starts after Open, and the command is enlisted in it, which
                // SqlClient requires for commands on a connection with a pending local
                // transaction.
                SqlTransaction sqlTransaction = DBConnection.BeginTransaction("X");

                command.Connection = DBConnection;
                command.Transaction = sqlTransaction;
                
                try
                {
                    // Zuordnungen eintragen
                    foreach (Artikel aktArtikel in typenZuordnen)
                    {
                        command.CommandText = SQL_TYPE_PROJEKT_ZUORDNEN;
                        // Cleared on each pass because one command object is reused for every
                        // type.
                        command.Parameters.Clear();
                        command.Parameters.Add("@PRJ_ID", SqlDbType.BigInt).Value = projekt.Id;
                        command.Parameters.Add("@TYPE_ID", SqlDbType.BigInt).Value = aktArtikel.ID;
                        // Supplies the creation and change tracking parameters named in the
                        // INSERT.
                        AddTrackingDataInsert(command);
                        command.ExecuteNonQuery();
                    }
                    // Commits only after all inserts; with an empty list the transaction commits
                    // without any statement and the method returns true.
                    sqlTransaction.Commit();
                    // This is the only point where result changes; every failure path throws
                    // instead of returning false.
                    result = true;
                }
                catch (Exception e)
                {
                    // A rollback error is logged and swallowed, so the caller receives the
                    // original exception.
                    try
                    {
                        AppLogManager.Error(e, "Rollback aller Typezuordnung am Kunde '" + projekt.Id.ToString() + "' ...");
                        sqlTransaction.Rollback();
                    }
                    catch (Exception ew)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ew.GetType());
                        Console.WriteLine("  Message: {0}", ew.Message);
                        AppLogManager.Error(ew);
                    }
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("TypenProjektZuordnen", e);
                }
                finally
                {
                    DBConnection.Close();
                }
            }
            return result;
        }

        public static bool TypeProjekteNichtZuordnen(Projekt projekt, List<Artikel> typenNichtZuordnen)
        {
            bool result = false;
            
            using (SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // Opened before the try, so a connection failure propagates unwrapped and
                // unlogged.
                DBConnection.Open();

                SqlCommand command = new SqlCommand();
                command.CommandTimeout = MyCommandTimeout;
                SqlTransaction sqlTransaction = DBConnection.BeginTransaction("X");

                command.Connection = DBConnection;
                command.Transaction = sqlTransaction;
                
                try
                {
                    // Typen zuordnungen löschen
                    foreach (Artikel aktArtikel in typenNichtZuordnen)
                    {
                        command.CommandText = SQL_TYPE_PROJEKTE_ZUORDNUNG_ENTFERNEN;
                        command.Parameters.Clear();
                        command.Parameters.Add("@PRJ_ID", SqlDbType.BigInt).Value = projekt.Id;
                        command.Parameters.Add("@TYPE_ID", SqlDbType.Int).Value = aktArtikel.ID;
                        // Supplies the change user and change date parameters that the UPDATE
                        // names.
                        AddTrackingDataUpdate(command);
                        command.ExecuteNonQuery();
                    }
                    // Links that were already deleted match no row and change nothing, yet the
                    // call still counts as a success.
                    sqlTransaction.Commit();
                    result = true;
                }
                catch (Exception e)
                {
                    try
                    {
                        AppLogManager.Error(e, "Rollback der Löschung aller Typzuordnungen am Projekt '" + projekt.Id.ToString() + "' ...");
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
