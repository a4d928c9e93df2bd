/*
 * Reads customer rows from the TimeKunde table into Kunde objects, either as a full list or as a
 * single record by id. Each method opens its own SqlConnection from the shared connection string,
 * runs one of the SQL constants below, maps the id, wawiID, bezeichnung and aktiv columns, and
 * closes the connection in a finally block. Any failure is logged and rethrown wrapped in the
 * project's SystemException with a fixed key.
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
    public class KundenDB : BaseDB
    {
        #region Datenbank SQL-Stringkonstanten

        /// <summary>
        /// Every query in this class skips rows whose id is 0 or below.
        /// </summary>
        public const string SQL_SELECT_ALLE_KUNDEN =
            "SELECT * FROM TimeKunde WHERE id > 0";

        public const string SQL_SELECT_ALLE_AKTIVEN_KUNDEN =
            "SELECT * FROM TimeKunde WHERE id > 0 AND aktiv = 1";

        /// <summary>
        /// Only active customers match, so an existing but inactive id yields no row.
        /// </summary>
        public const string SQL_SELECT_KUNDE =
            "SELECT * FROM TimeKunde WHERE id > 0 AND aktiv = 1 AND id = @KD_ID";

        #endregion

        /// <summary>
        /// Ermittelt alle Kunden aus der Datenbank
        /// </summary>
        /// <param name="nurAktive"></param>
        /// <returns></returns>
        public static List<Kunde> GetAlleKunden(bool nurAktive)
        {
            // Returned empty rather than null when no row matches.
            List<Kunde> kunden = new List<Kunde>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = DBConnection;
                // Example: rows with ids 0, 1 and 2, where 2 is inactive, give ids 1 and 2 for
                // false and only 1 for true.
                if (nurAktive)
                {
                    command.CommandText = SQL_SELECT_ALLE_AKTIVEN_KUNDEN;
                }
                else
                {
                    command.CommandText = SQL_SELECT_ALLE_KUNDEN;
                }
                DBConnection.Open();
                SqlDataReader reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Kunde kunde = new Kunde();
                        // The casts require bigint, bit and non-NULL text columns; a NULL or a
                        // different column type throws and ends in the wrapped exception below.
                        kunde.ID = (long)reader["id"];
                        kunde.WawiID = (long)reader["wawiID"];
                        kunde.Bezeichnung = (string)reader["bezeichnung"];
                        kunde.Aktiv = (bool)reader["aktiv"];
                        kunden.Add(kunde);
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("FehlerDbGetAlleKunden", e);
            }
            finally
            {
                // Runs on success and on failure, so the connection is closed before any exception
                // leaves the method.
                DBConnection.Close();
            }
            return kunden;
        }

        /// <summary>
        /// Ermittelt einen Kunden aus der Datenbank
        /// </summary>
        /// <param name="kundeId"></param>
        /// <returns></returns>
        public static Kunde GetKunde(ulong kundeId)
        {
            // Stays null when no active customer with this id exists, and callers must handle
            // that.
            Kunde kunde = null;

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection DBConnection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = DBConnection;
                command.CommandText = SQL_SELECT_KUNDE;
                // The unsigned id is sent as a BigInt parameter rather than concatenated into the
                // SQL text.
                command.Parameters.Add("@KD_ID", SqlDbType.BigInt).Value = kundeId;
                DBConnection.Open();
                SqlDataReader reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        kunde = new Kunde();
                        kunde.ID = (long)reader["id"];
                        kunde.WawiID = (long)reader["wawiID"];
                        kunde.Bezeichnung = (string)reader["bezeichnung"];
                        kunde.Aktiv = (bool)reader["aktiv"];
                        // Only the first matching row is mapped; the loop exits after it.
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException ("GetKunden", e);
            }
            finally
            {
                DBConnection.Close();
            }
            return kunde;
        }
    }
}
