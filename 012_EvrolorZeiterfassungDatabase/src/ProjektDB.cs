/*
 * Reads projects from TimeTableProject together with their links to customers (Time_Kunde_Projekt)
 * and users (Time_Projekt_User). Some methods map project rows straight into TimeTableProject or
 * Projekt objects. The two "not assigned" methods first get ID lists from EXCEPT queries, then
 * load each entry through GetProjekt or MitarbeiterDB.GetMitarbeiter, which adds one query per ID.
 * Every method opens its own connection from SingletoneDBConnection, logs any failure, rethrows it
 * as SystemException with a message key and closes the connection in finally.
 */
using System;
using System.Collections.Generic;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using System.Data.SqlClient;
using System.Data;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;

namespace Evrolor.Zeiterfassung.Database
{
    public class ProjektDB : BaseDB
    {

        /// <summary>
        /// Only project IDs above 0 are selected. GetProjekt, by contrast, can load ID 0.
        /// </summary>
        public const String SQL_SELECT_ALLE_PROJEKTE = "SELECT * FROM TimeTableProject WHERE timeTableProjectID > 0";
        public const string SQL_SELECT_PROJEKT = "SELECT * FROM TimeTableProject WHERE timeTableProjectID = @ID";
        public const string SQL_SELECT_KUNDEN_NICHT_ZUGEORDNETE_PROJEKTE = "SELECT TimeTableProject.timeTableProjectID FROM TimeTableProject WHERE TimeTableProject.timeTableProjectID > 0 AND TimeTableProject.isEnabled = 1 EXCEPT SELECT Time_Kunde_Projekt.projektId FROM Time_Kunde_Projekt WHERE Time_Kunde_Projekt.kundeId = @KD_ID AND Time_Kunde_Projekt.deleted = 0";
        public const string SQL_SELECT_PROJEKT_NICHT_ZUGEORDNETE_MITARBEITER = "SELECT [User].userID FROM [User] WHERE [User].userID > 0 AND visible = 1 AND appVisible = 1 EXCEPT SELECT Time_Projekt_User.userId FROM Time_Projekt_User WHERE Time_Projekt_User.projektId = @PRJ_ID AND Time_Projekt_User.deleted = 0";
        /// <summary>
        /// Selects enabled, visible projects to which the user has a non-deleted link. SELECT *
        /// over the comma join returns both tables' columns, and the mappers read only project
        /// columns by name.
        /// </summary>
        public const string SQL_SELECT_PROJEKTE_DES_MITARBEITERS = "SELECT * FROM [TimeTableProject], [Time_Projekt_User] WHERE [TimeTableProject].isEnabled = 1 AND [TimeTableProject].isVisible = 1 AND [Time_Projekt_User].deleted = 0 AND [TimeTableProject].timeTableProjectID = [Time_Projekt_User].projektId AND [Time_Projekt_User].userId = @USR_ID";
        public const string SQL_SELECT_PROJEKTE_DES_MITARBEITERS_MIT_KUNDEN = "SELECT * FROM [TimeTableProject], [Time_Projekt_User], [Time_Kunde_Projekt], [TimeKunde] WHERE [TimeTableProject].isEnabled = 1 AND [TimeTableProject].isVisible = 1 AND [Time_Projekt_User].deleted = 0 AND [TimeTableProject].timeTableProjectID = [Time_Projekt_User].projektId AND [TimeTableProject].timeTableProjectID = [Time_Kunde_Projekt].projektId AND [Time_Kunde_Projekt].deleted = 0 AND [TimeKunde].id = [Time_Kunde_Projekt].kundeId AND [TimeKunde].aktiv = 1 AND [Time_Projekt_User].userId = @USR_ID AND [Time_Kunde_Projekt].kundeId = @KD_ID";

        /// <summary>
        /// Returns the projects linked to userId, optionally limited to kunde; a null kunde means
        /// no customer filter. The list is empty when nothing matches.
        /// </summary>
        public static IEnumerable<TimeTableProject> GetTimeProjects4ActUser(Kunde kunde, ulong userId)
        {
            var timeProjectList = new List<TimeTableProject>();
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                // The customer query also needs @KD_ID. Both query texts use @USR_ID, so that
                // parameter is added after the branch for either case.
                if (kunde != null)
                {
                    cmd.CommandText = SQL_SELECT_PROJEKTE_DES_MITARBEITERS_MIT_KUNDEN;
                    cmd.Parameters.Add("@KD_ID", SqlDbType.BigInt).Value = kunde.ID;
                }
                else
                {
                    cmd.CommandText = SQL_SELECT_PROJEKTE_DES_MITARBEITERS;
                }
                cmd.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = userId;
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    TimeTableProject timeTableProject = null;
                    while (reader.Read())
                    {
                        // SqlDataReader looks up a name exactly first and then case-insensitively,
                        // so BackColor and ForeColor still find backColor and foreColor. "as"
                        // gives null for DBNull in the nullable fields, while ID, Name, IsEnabled
                        // and IsVisible must be non-null.
                        timeTableProject = new TimeTableProject()
                        {
                            ID = (int)reader["timeTableProjectID"],
                            Name = (string)reader["timeTableProject"],
                            IsAbsence = reader["isAbsence"] as bool?,
                            IsOutOfOffice = reader["isOutOfOffice"] as bool?,
                            IsEnabled = (bool)reader["isEnabled"],
                            IsVisible = (bool)reader["isVisible"],
                            IsCustom = reader["isCustom"] as bool?,
                            BackColor = reader["BackColor"] as int?,
                            ForeColor = reader["ForeColor"] as int?
                        };
                        timeProjectList.Add(timeTableProject);
                    }
                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbGetZugeordneteMitarbeiter", ex);
            }

            finally
            {
                conn.Close();
            }

            return timeProjectList;
        }

        /// <summary>
        /// Uses the same query choice, parameters and mapping as GetTimeProjects4ActUser, so both
        /// return the same list for the same arguments.
        /// </summary>
        public static IEnumerable<TimeTableProject> GetTimeProjects4User(Kunde kunde, ulong userId)
        {
            var timeProjectList = new List<TimeTableProject>();
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                if (kunde != null)
                {
                    cmd.CommandText = SQL_SELECT_PROJEKTE_DES_MITARBEITERS_MIT_KUNDEN;
                    cmd.Parameters.Add("@KD_ID", SqlDbType.BigInt).Value = kunde.ID;
                }
                else
                {
                    cmd.CommandText = SQL_SELECT_PROJEKTE_DES_MITARBEITERS;
                }
                cmd.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = userId;
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    TimeTableProject timeTableProject = null;
                    while (reader.Read())
                    {
                        timeTableProject = new TimeTableProject()
                        {
                            ID = (int)reader["timeTableProjectID"],
                            Name = (string)reader["timeTableProject"],
                            IsAbsence = reader["isAbsence"] as bool?,
                            IsOutOfOffice = reader["isOutOfOffice"] as bool?,
                            IsEnabled = (bool)reader["isEnabled"],
                            IsVisible = (bool)reader["isVisible"],
                            IsCustom = reader["isCustom"] as bool?,
                            BackColor = reader["BackColor"] as int?,
                            ForeColor = reader["ForeColor"] as int?
                        };
                        timeProjectList.Add(timeTableProject);
                    }
                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbGetZugeordneteMitarbeiter", ex);
            }

            finally
            {
                conn.Close();
            }

            return timeProjectList;
        }


        /// <summary>
        /// Returns the users not yet linked to projekt. Each distinct ID from the EXCEPT query is
        /// loaded through MitarbeiterDB.GetMitarbeiter while this reader is still open.
        /// </summary>
        public static List<Mitarbeiter> ErmittleNichtZugeordneteMitarbeiter(Projekt projekt)
        {
            var ergebnis = new List<Mitarbeiter>();
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                cmd.CommandText = ProjektDB.SQL_SELECT_PROJEKT_NICHT_ZUGEORDNETE_MITARBEITER;
                cmd.Parameters.Add("@PRJ_ID", SqlDbType.BigInt).Value = projekt.Id;
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    Mitarbeiter mitarbeiter;
                    while (reader.Read())
                    {
                        // userID is bigint, so it is unboxed as long first and then converted to
                        // ulong. The query's userID > 0 keeps the value positive.
                        ulong userId = (ulong)(long)reader["userID"];
                        mitarbeiter = MitarbeiterDB.GetMitarbeiter(userId);
                        // IDs for which GetMitarbeiter returns null are skipped, not added.
                        if (mitarbeiter != null)
                        {
                            ergebnis.Add(mitarbeiter);
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbGetNichtZugeordneteMitarbeiter", ex);
            }

            finally
            {
                conn.Close();
            }

            return ergebnis;
        }

        /// <summary>
        /// Returns enabled projects not yet assigned to kunde. Each one is loaded through
        /// GetProjekt on a second connection while this reader stays open.
        /// </summary>
        public static List<Projekt> ErmittleNichtZugeordneteProjekte(Kunde kunde)
        {
            var ergebnis = new List<Projekt>();
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                cmd.CommandText = ProjektDB.SQL_SELECT_KUNDEN_NICHT_ZUGEORDNETE_PROJEKTE;
                cmd.Parameters.Add("@KD_ID", SqlDbType.BigInt).Value = kunde.ID;
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    Projekt projekt;
                    while (reader.Read())
                    {
                        int id = (int)reader["timeTableProjectID"];
                        // Costs one extra query per ID: with 50 unassigned projects, this method
                        // runs 51 queries in all.
                        projekt = GetProjekt(id);
                        // The query already filtered on isEnabled = 1; this repeats the check on
                        // the row that GetProjekt read.
                        if (projekt.Aktiv)
                        {
                            ergebnis.Add(projekt);
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbGetZugeordneteProjekte", ex);
            }

            finally
            {
                conn.Close();
            }

            return ergebnis;
        }

        /// <summary>
        /// Loads all projects with ID above 0, enabled or not, mapping only Id, Aktiv and
        /// Bezeichnung.
        /// </summary>
        public static List<Projekt> ErmittleAlleProjekte()
        {
            var ergebnis = new List<Projekt>();
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                cmd.CommandText = ProjektDB.SQL_SELECT_ALLE_PROJEKTE;
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Projekt result = new Projekt();
                        // The name timeTableProjectId differs in case from the column
                        // timeTableProjectID, and the reader's case-insensitive fallback still
                        // finds it.
                        result.Id = (int)reader["timeTableProjectId"];
                        result.Aktiv = (bool)reader["isEnabled"];
                        result.Bezeichnung = (string)reader["timeTableProject"];

                        ergebnis.Add(result);
                    }
                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbGetAlleProjekte", ex);
            }

            finally
            {
                conn.Close();
            }

            return ergebnis;
        }

        /// <summary>
        /// Returns the project with ID pId, or null when no row matches. Id comes from the
        /// argument, not from the row.
        /// </summary>
        public static Projekt GetProjekt(Int32 pId)
        {
            Projekt result = null;
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                cmd.Connection = conn;
                cmd.CommandText = ProjektDB.SQL_SELECT_PROJEKT;
                cmd.Parameters.Add("@ID", SqlDbType.Int).Value = pId;

                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        result = new Projekt();
                        result.Id = pId;
                        result.Aktiv = (Boolean)reader["isEnabled"];
                        // ID 0 gets an empty Bezeichnung whatever name is stored for it, and the
                        // two list queries above exclude ID 0.
                        if (pId == 0)
                        {
                            result.Bezeichnung = "";
                        }
                        else
                        {
                            result.Bezeichnung = (string)reader["timeTableProject"];
                        }
                        // Only the first row is mapped, even if more rows match.
                        break;
                    }
                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbGetProjekt", ex);
            }

            finally
            {
                conn.Close();
            }

            return result;
        }
    }
}
