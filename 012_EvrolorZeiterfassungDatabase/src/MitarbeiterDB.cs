/*
 * Provides static data access for employees (Mitarbeiter): their user records, groups and shifts,
 * time profiles, assigned activity types, authorisations, settings and login candidates. Methods
 * that query SQL directly each build a fresh SqlCommand and SqlConnection from
 * SingletoneDBConnection's connection string, open it inside a try, read rows into domain objects
 * and close the connection in finally. The others delegate to the user-management instance
 * SingletoneUM4.Instance.am or to ArbeitszeitUtil, and turn AbsenceUser objects into Mitarbeiter
 * through AbsenceManagementConversions. Shift lookup for a day chains
 * ErmittleGruppenDesMitarbeiters, ErmittleSchichtenDerGruppeGueltigAm and SchichtenErmitteln,
 * filtering by validity dates and shift offset. Most failures are logged through AppLogManager and
 * rethrown as the project's SystemException, but GetAuthorisationExtraList and GetLoginUsersForZE
 * only log and return.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Evrolor.Zeiterfassung.Data;
using Exceptions = Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Data.Exceptions;
using EvroLor.UserManagement;
using OrganisationalUnit = EvroLor.UserManagement.OrganisationalUnit;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;
using System.Collections.ObjectModel;
using EvroLor.Common.Core;
using Evrolor.Common.Core;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Database
{
    /// <summary>
    /// Stateless holder of static methods; MyCommandTimeout, applied to every SqlCommand built
    /// here, is inherited from BaseDB because this class does not declare it.
    /// </summary>
    public class MitarbeiterDB : BaseDB
    {
        /// <summary>
        /// Table and column names spliced into SQL text at run time; renaming one changes every
        /// query built from it, not only the ones for the Zeitprofil table.
        /// </summary>
        protected const string TABELLE_ZEITPROFIL = "Zeitprofil";
        protected const string TABELLE_USER = "User";
        protected const string COLUMN_GELOESCHT = "geloescht";
        protected const string COLUMN_ERSTELLT_USER = "erstelltUserID";
        protected const string COLUMN_ERSTELLT_AM = "erstelltAm";
        protected const string COLUMN_GEAENDERT_USER = "geaendertUserID";
        protected const string COLUMN_GEAENDERT_AM = "geaendertAm";

        protected const string USER_ID = "userID";

        /// <summary>
        /// Column names read by ErmittleZeitprofilAusReader; ZEITPROFIL_ID and ZEITPROFIL_AKTIV are
        /// also reused for the id and aktiv columns of Gruppe and Gruppe_Kontext in
        /// ErmittleGruppenkontexte.
        /// </summary>
        protected const string ZEITPROFIL_ID = "id";
        protected const string ZEITPROFIL_BEZEICHNUNG = "bezeichnung";
        protected const string ZEITPROFIL_KURZBEZEICHNUNG = "kurzbezeichnung";
        protected const string ZEITPROFIL_KOMMENTAR = "kommentar";
        protected const string ZEITPROFIL_VON_AZ_MO = "vonArbeitZeitMo";
        protected const string ZEITPROFIL_BIS_AZ_MO = "bisArbeitZeitMo";
        protected const string ZEITPROFIL_VON_AZ_DI = "vonArbeitZeitDi";
        protected const string ZEITPROFIL_BIS_AZ_DI = "bisArbeitZeitDi";
        protected const string ZEITPROFIL_VON_AZ_MI = "vonArbeitZeitMi";
        protected const string ZEITPROFIL_BIS_AZ_MI = "bisArbeitZeitMi";
        protected const string ZEITPROFIL_VON_AZ_DO = "vonArbeitZeitDo";
        protected const string ZEITPROFIL_BIS_AZ_DO = "bisArbeitZeitDo";
        protected const string ZEITPROFIL_VON_AZ_FR = "vonArbeitZeitFr";
        protected const string ZEITPROFIL_BIS_AZ_FR = "bisArbeitZeitFr";
        protected const string ZEITPROFIL_VON_AZ_SA = "vonArbeitZeitSa";
        protected const string ZEITPROFIL_BIS_AZ_SA = "bisArbeitZeitSa";
        protected const string ZEITPROFIL_VON_AZ_SO = "vonArbeitZeitSo";
        protected const string ZEITPROFIL_BIS_AZ_SO = "bisArbeitZeitSo";
        protected const string ZEITPROFIL_VON_PAUSE = "vonPauseZeit";
        protected const string ZEITPROFIL_BIS_PAUSE = "bisPauseZeit";
        protected const string ZEITPROFIL_DAUER = "dauer";
        protected const string ZEITPROFIL_AKTIV = "aktiv";
        protected const string ZEITPROFIL_ARBEITSZEIT = "arbeitszeit";
        protected const string ZEITPROFIL_VORRANG_FEIERTAGE = "vorrangFeiertage";
        protected const string ZEITPROFIL_VORRANG_SONNTAG = "vorrangSonntag";

        //-----------------------------------------------------------
        // select für die nicht zugeordneten Typen
        public const string SQL_SELECT_MITARBEITER_NICHT_ZUGEORDNETE_TYPEN = "SELECT TimeTableType.timeTableTypeID FROM TimeTableType WHERE TimeTableType.timeTableTypeID > 1 AND TimeTableType.isVisible = 1 AND TimeTableType.isEnabled = 1 EXCEPT SELECT Time_User_Type.typeId FROM Time_User_Type WHERE Time_User_Type.userId = @USR_ID AND Time_User_Type.deleted = 0";
        /// <summary>
        /// Returns every column of the user's non-deleted type assignments;
        /// ErmittleMitarbeiterZugeordneteTypen reads only typeId from it, and a type assigned twice
        /// yields two rows and two Artikel entries.
        /// </summary>
        public const string SQL_SELECT_MITARBEITER_ZUGEORDNETE_TYPEN = "SELECT * FROM Time_User_Type WHERE userId = @USR_ID AND deleted = 0";

        /// <summary>
        /// Matches memberships where the user is leader or assistant of a unit; the two level
        /// parameters are filled from UserLevel.Leader and UserLevel.Assistant, so one row of
        /// either kind is enough.
        /// </summary>
        private const string SELECT_ORGUNIT_FOR_LEADER = "SELECT organisationalUnitID "
                                                       + "FROM OrganisationalUnit_has_User "
                                                       + "WHERE userID = @USER_ID AND (unitUserLevelID = @UNIT_USER_LEVEL_LEADER OR unitUserLevelID = @UNIT_USER_LEVEL_ASSISTANT)";
        /// <summary>
        /// Reads the whole AuthorisationExtra table with no filter; the row order is whatever the
        /// server returns for a plain SELECT.
        /// </summary>
        private const string SQL_SELECT_ALLE_AUTHORISATION_EXTRA = "SELECT * FROM AuthorisationExtra";
        /// <summary>
        /// Returns the user's stored authorisation rows; GetUserHasAuthorization reads
        /// authorisationID and allowed from each.
        /// </summary>
        private const string SQL_SELECT_ALLE_USER_HAS_AUTHORISATION = "SELECT * FROM User_has_Authorisation WHERE userID = @USER_ID";

        /// <summary>
        /// Login query limited to users whose id appears as kontextID in TimeSetting with
        /// ZeiterfassungAktiv or UebergeordnetVerwenden set to 'true'; because AND binds tighter
        /// than OR, each setting is paired with its own value test.
        /// </summary>
        private const string SELECT_LOGIN_USERS_FOR_ZE_ALT= "SELECT userID, surname, firstname, loginName, loginPassword, ntsid, entryDate, retirementDate "
                                                          + " FROM dbo.[User] AS u "
                                                          + " WHERE(LEN(CAST(ntsid As nvarchar(4000))) > 0 Or LEN(CAST(loginPassword As nvarchar(4000))) > 0 ) "
                                                          + " And appVisible = 1 And visible = 1 "
                                                          + " AND entryDate<GETDATE() AND retirementDate >= @RETIREMENT_DATE"
                                                          + " AND(userID IN (SELECT kontextID FROM dbo.TimeSetting AS t WHERE(setting = 'ZeiterfassungAktiv') AND(value = 'true') OR (setting = 'UebergeordnetVerwenden') AND(value = 'true')))"
                                                          + " order by firstname";

        private const string SELECT_LOGIN_USERS_FOR_ZE =  "SELECT userID, surname, firstname, loginName, loginPassword, ntsid, entryDate, retirementDate, isoCardId "
                                                            + " FROM dbo.[User] AS u "
                                                            + " WHERE(LEN(CAST(ntsid As nvarchar(4000))) > 0 Or LEN(CAST(loginPassword As nvarchar(4000))) > 0 Or isoCardId > 0) "
                                                            + " And appVisible = 1 And visible = 1 "
                                                            + " AND entryDate<GETDATE() AND retirementDate >= @RETIREMENT_DATE"
                                                            + " order by firstname";


        //-----------------------------------------------------------

        /// <summary>
        /// Prüft, ob der aktuelle Mitarbeiter Abteilungsleiter ist
        /// </summary>
        /// <returns>True wenn Abteilungsleiter</returns>
        public static bool IstMitarbeiterAbteilungsleiter(ulong userId)
        {
            // Stays false when the query returns no rows; any failure throws instead of returning
            // false.
            bool result = false;

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            // A new connection per call; it is only opened inside the try so that an Open failure
            // is also logged and wrapped.
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                command.Connection = connection;
                command.CommandText = SELECT_ORGUNIT_FOR_LEADER;

                // The ulong id goes into a BigInt parameter, and the level enums into TinyInt
                // parameters matching unitUserLevelID.
                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId;
                command.Parameters.Add("@UNIT_USER_LEVEL_LEADER", SqlDbType.TinyInt).Value = UserLevel.Leader;
                command.Parameters.Add("@UNIT_USER_LEVEL_ASSISTANT", SqlDbType.TinyInt).Value = UserLevel.Assistant;


                connection.Open();
        
                SqlDataReader reader = command.ExecuteReader();

                // A single matching unit decides the answer, so the loop stops at the first row
                // read.
                if (reader.HasRows)
                {
                    // wenn er eine OU als Leader oder Stellvertreter hat, ist er automatisch ein Abteilungsleiter
                    // weitere OUs sind nicht gebraucht (OR) und explizites prüfen nicht nötig
                    while (reader.Read())
                    {
                        result = true;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                // The exception is logged first and then rethrown as the project's SystemException
                // alias (not System.SystemException), carrying the original exception.
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDb_IstMitarbeiterAbteilungsleiter", ex);
            }
            finally
            {
                // Runs on success and on failure; SqlConnection.Close may be called on a
                // connection that never opened.
                connection.Close();
            }

            return result;
        }

        /// <summary>
        /// Sucht Mitarbeiter anhand von Such-Kriterien
        /// </summary>
        /// <param name="suchkriterien">Suchkriterien</param>
        /// <returns>Liste der gefundenen Mitarbeiter</returns>
        public static List<Mitarbeiter> SucheMitarbeiter(MitarbeiterSuche suchkriterien)
        {
            // Filled from the full user list returned by GetUserList(1, 0), the same call
            // ErmittleMitarbeiter makes, so both return the same employees; the suchkriterien
            // argument is not read.
            List<Mitarbeiter> mitarbeiter = new List<Mitarbeiter>();

            try
            {
                List<AbsenceUser> users = SingletoneUM4.Instance.am.GetUserList(1, 0);

                foreach (var user in users)
                {
                    // Each AbsenceUser is converted to a Zeiterfassung User first, since
                    // Mitarbeiter is constructed from that type.
                    Evrolor.Zeiterfassung.Data.User zeUser = AbsenceManagementConversions.ToZeiterfassungUser(user);
                    Mitarbeiter ma = new Mitarbeiter(zeUser);
                    mitarbeiter.Add(ma);
                }
            }
            catch (Exception ex)
            {
                // A failure anywhere in the loop discards the partial list; the caller gets the
                // wrapped exception instead.
                AppLogManager.Error(ex);
                throw new Exceptions.SystemException("FehlerDbMitarbeiterSearch", ex);
            }

            return mitarbeiter;
        }

        /// <summary>
        /// Ermittelt anhand der Mitarbeiter-ID den passenden Mitarbeiter.
        /// </summary>
        /// <param name="mitarbeiterId">Mitarbeiter-ID</param>
        /// <returns>Mitarbeiter oder null, falls nicht gefunden</returns>
        public static Mitarbeiter SucheMitarbeiter(ulong mitarbeiterId)
        {
            Mitarbeiter result = null;
            try
            {
                // Same GetUser arguments as GetMitarbeiter; unlike GetUser in this class, there is
                // no null check here, so the returned AbsenceUser goes straight into the
                // conversion.
                AbsenceUser amUser = SingletoneUM4.Instance.am.GetUser(mitarbeiterId, false, false, true, false, false, 1);
                Evrolor.Zeiterfassung.Data.User user = AbsenceManagementConversions.ToZeiterfassungUser(amUser);

                Mitarbeiter ma = new Mitarbeiter(user);
                result = ma;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Exceptions.SystemException("FehlerDbMitarbeiterGet", ex);
            }
            return result;
        }

        /// <summary>
        /// Adds the users of the unit to abteilung.Mitarbeiter in place and returns the same
        /// instance; calling it twice on one Abteilung adds every employee again. appVisible is
        /// passed through to GetUserList as its filter value, defaulting to 1.
        /// </summary>
        public static Abteilung Nachladen(Abteilung abteilung, int appVisible = 1)
        {
            Abteilung result = abteilung;
            try
            {
                // The Abteilung is mapped to the user-management OrganisationalUnit before the
                // unit's users can be requested.
                OrganisationalUnit ou = AbsenceManagementConversions.GetOrganisationalUnit(abteilung);
                List<AbsenceUser> users = SingletoneUM4.Instance.am.GetUserList(ou, appVisible, 0, false);
                foreach (var user in users)
                {
                    Evrolor.Zeiterfassung.Data.User zeUser = AbsenceManagementConversions.ToZeiterfassungUser(user);
                    Mitarbeiter ma = new Mitarbeiter(zeUser);
                    result.Mitarbeiter.Add(ma);
                }
            }
            catch (Exception ex)
            {
                // Because result is the caller's own object, employees added before the failure
                // stay in abteilung.Mitarbeiter when this exception is thrown.
                AppLogManager.Error(ex);
                throw new Exceptions.SystemException("FehlerDbMitarbeiterNachladen", ex);
            }

            return result;
        }

        public static Mitarbeiter GetMitarbeiter(ulong mitarbeiterId)
        {
            Mitarbeiter result = null;
            try
            {
                // Same lookup as SucheMitarbeiter(ulong); the fourth flag and the trailing 1 are
                // fixed, the rest false.
                AbsenceUser amUser = SingletoneUM4.Instance.am.GetUser(mitarbeiterId, false, false, true, false, false, 1);
                Evrolor.Zeiterfassung.Data.User user = AbsenceManagementConversions.ToZeiterfassungUser(amUser);

                result = new Mitarbeiter(user);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Exceptions.SystemException("FehlerDbMitarbeiterGet", ex);
            }
            return result;
        }

        /// <summary>
        /// Returns the raw AbsenceUser; the optional flags are forwarded to GetUser in order, with
        /// the sixth argument fixed to false and the last to 1.
        /// </summary>
        public static AbsenceUser GetUser(ulong userId, bool getExclusion = false, bool getRegion = false, bool getDeputy = false, bool getNTSID = false)
        {
            AbsenceUser user;
            // No try here, so exceptions from GetUser reach the caller unwrapped; only a null
            // result is turned into UnknownUserException.
            AbsenceUser result = SingletoneUM4.Instance.am.GetUser(userId, getExclusion, getRegion, getDeputy, getNTSID, false, 1);
            if (result != null)
            {
                user = result;
            }
            else
            {
                // The logged text and the exception message are the same string, so a missing user
                // can be matched in the log.
                AppLogManager.Error("MsgLoginFailUser, GetUser, DB");
                throw new UnknownUserException("MsgLoginFailUser");
            }

            return user;
        }

        public static List<Mitarbeiter> ErmittleMitarbeiter()
        {
            List<Mitarbeiter> mitarbeiter = new List<Mitarbeiter>();

            try
            {
                // Unlike Nachladen, no unit filter is passed; the result is the full user list
                // converted one by one.
                List<AbsenceUser> users = SingletoneUM4.Instance.am.GetUserList(1, 0);

                foreach (var user in users)
                {
                    Evrolor.Zeiterfassung.Data.User zeUser = AbsenceManagementConversions.ToZeiterfassungUser(user);
                    Mitarbeiter ma = new Mitarbeiter(zeUser);
                    mitarbeiter.Add(ma);

                }
            }

            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Exceptions.SystemException("FehlerDbMitarbeiterSearch", ex);
            }

            return mitarbeiter;
        }

        public static List<Artikel> ErmittleMitarbeiterNichtZugeordneteTypen(Mitarbeiter mitarbeiter)
        {
            // The query returns visible, enabled types with id above 1 minus the user's
            // non-deleted assignments; EXCEPT also drops duplicate ids. Example: types 2, 3 and 4
            // qualify, the user has 3 with deleted = 0 and 4 with deleted = 1, so 2 and 4 come
            // back.
            List<Artikel> results = new List<Artikel>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_MITARBEITER_NICHT_ZUGEORDNETE_TYPEN;

                // A null mitarbeiter fails here inside the try and surfaces as the wrapped
                // SystemException.
                command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = mitarbeiter.ID;

                connection.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // The id column must arrive as a boxed int; any other CLR type throws
                        // InvalidCastException, which is wrapped below.
                        int typId = (int)reader["timeTableTypeID"];
                        // Types for which ErmittleArtikel returns null are skipped rather than
                        // added, so the list can be shorter than the row count.
                        Artikel artikel = ZeitTypDB.ErmittleArtikel(typId, null);

                        if (artikel != null)
                        {
                            results.Add(artikel);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbGetNichtZugeordneteTypen", ex);
            }
            finally
            {
                connection.Close();
            }

            return results;
        }

        public static ObservableCollection<GruppenMitarbeiter> ErmittleGruppenDesMitarbeiters(Mitarbeiter ma)
        {
            ObservableCollection<GruppenMitarbeiter> results = new ObservableCollection<GruppenMitarbeiter>();

            // ma is passed as the context, so ErmittleGruppenkontexte creates GruppenMitarbeiter
            // objects only if ma.KtxTyp reports IsMitarbeiter.
            ObservableCollection<IGruppenKontext> gruppenKtxListe = MitarbeiterDB.ErmittleGruppenkontexte(ma);

            // The foreach performs an explicit cast to GruppenMitarbeiter; an element of any other
            // type would throw InvalidCastException here.
            foreach (GruppenMitarbeiter gktx in gruppenKtxListe)
            {
                results.Add(gktx);
            }

            return results;
        }

        public static ObservableCollection<IGruppenKontext> ErmittleGruppenkontexte(IKontext ktx)
        {
            string TABELLE_GRUPPENKTX = "Gruppe_Kontext";

            // Joins Gruppe with Gruppe_Kontext: only active groups and non-deleted links are
            // returned, filtered by context type id and context id. Gruppe.id is aliased to gid so
            // it does not clash with the link's own id column.
            string SQL_SELECT_GRUPPENKTX = "SELECT Gruppe.id as gid, " + TABELLE_GRUPPENKTX + ".id, " +
                                                     TABELLE_GRUPPENKTX + ".gueltigVon, " +
                                                     TABELLE_GRUPPENKTX + ".gueltigBis, " +
                                                     TABELLE_GRUPPENKTX + "." + ZEITPROFIL_AKTIV + ", " +
                                                     TABELLE_GRUPPENKTX + ".vFarbe, " +
                                                     TABELLE_GRUPPENKTX + ".hFarbe " +
                                           "FROM [Gruppe], [" + TABELLE_GRUPPENKTX + "] " +
                                          "WHERE [Gruppe]." + ZEITPROFIL_AKTIV + " = 1 " +
                                          "AND [" + TABELLE_GRUPPENKTX + "].geloescht = 0 " +
                                          "AND [Gruppe].id = [" + TABELLE_GRUPPENKTX + "].gruppeId " +
                                          "AND [" + TABELLE_GRUPPENKTX + "].kontextTypId = @KTXTYP_ID " +
                                          "AND [" + TABELLE_GRUPPENKTX + "].kontextId = @KTX_ID";

            ObservableCollection<IGruppenKontext> results = new ObservableCollection<IGruppenKontext>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                IGruppenKontext gruppenKtx = null;

                command.Connection = connection;

                command.CommandText = SQL_SELECT_GRUPPENKTX;
                command.Parameters.Clear();

                // The context type id goes in as Int and the context id as BigInt, matching
                // kontextTypId and kontextId.
                command.Parameters.Add("@KTXTYP_ID", SqlDbType.Int).Value = ktx.KtxTyp.id;
                command.Parameters.Add("@KTX_ID", SqlDbType.BigInt).Value = ktx.KtxId;

                connection.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // The object built for a row depends on the context kind: an employee
                        // gives GruppenMitarbeiter, a time profile gives Schicht. ktx must be one
                        // of these two kinds, since no other branch assigns gruppenKtx.
                        if (ktx.KtxTyp.IsMitarbeiter())
                        {
                            gruppenKtx = new GruppenMitarbeiter((Mitarbeiter)ktx);
                        }
                        else if (ktx.KtxTyp.IsZeitprofil())
                        {
                            gruppenKtx = new Schicht((Evrolor.Common.Core.Zeitprofil)ktx);
                        }

                        // Bigint values arrive boxed as long; they must be unboxed as long before
                        // the conversion to ulong, as unboxing straight to ulong throws.
                        gruppenKtx.Id = (ulong)(long)reader[ZEITPROFIL_ID];
                        gruppenKtx.GruppeId = (ulong)(long)reader["gid"];
                        // gueltigVon must be a datetimeoffset column, then it goes through
                        // DateTimeUtil's start-of-day and millisecond helpers before being stored,
                        // so the date comparisons in ErmittleSchichtenAmTag use the adjusted
                        // value.
                        gruppenKtx.GueltigVon = (DateTimeOffset)reader["gueltigVon"];
                        gruppenKtx.GueltigVon = Evrolor.Common.DateTimeUtil.GetStartOfDateWithOffset(gruppenKtx.GueltigVon);
                        gruppenKtx.GueltigVon = Evrolor.Common.DateTimeUtil.TruncateToMilliseconds(gruppenKtx.GueltigVon);

                        // A NULL gueltigBis leaves GueltigBis unset; callers such as
                        // ErmittleSchichtenAmTag treat a null GueltigBis as having no end.
                        object gueltigBis = reader["gueltigBis"];
                        if (gueltigBis != DBNull.Value)
                        {
                            gruppenKtx.GueltigBis = (DateTimeOffset)gueltigBis;
                            gruppenKtx.GueltigBis = Evrolor.Common.DateTimeUtil.GetEndOfDateWithOffset(gruppenKtx.GueltigBis.Value);
                            gruppenKtx.GueltigBis = Evrolor.Common.DateTimeUtil.TruncateToMilliseconds(gruppenKtx.GueltigBis.Value);
                        }

                        // Read from Gruppe_Kontext.aktiv, the only aktiv column in the select
                        // list; the group's own aktiv is already fixed to 1 by the WHERE clause.
                        gruppenKtx.Aktiv = (bool)reader[ZEITPROFIL_AKTIV];

                        // The colours are optional; a NULL keeps the object's default and a
                        // non-null value must be an int.
                        object vFarbe = reader["vFarbe"];
                        if (vFarbe != DBNull.Value)
                        {
                            gruppenKtx.vFarbe = (int)vFarbe;
                        }

                        object hFarbe = reader["hFarbe"];
                        if (hFarbe != DBNull.Value)
                        {
                            gruppenKtx.hFarbe = (int)hFarbe;
                        }

                        results.Add(gruppenKtx);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbErmittleGruppenkontexte", ex);
            }
            finally
            {
                connection.Close();
            }

            return results;
        }

        public static ObservableCollection<IGruppenKontext> ErmittleZugeordneteKontexte(ulong gruppenId, KontextTyp ktxTyp)
        {
            // Pure pass-through to ArbeitszeitUtil with the connection string from
            // SingletoneDBConnection.
            ObservableCollection<IGruppenKontext> results = ArbeitszeitUtil.ErmittleZugeordneteKontexte(gruppenId, ktxTyp, SingletoneDBConnection.Instance.connectionString);

            return results;
        }

        public static Evrolor.Common.Core.Zeitprofil ErmittleZeitprofil(ulong zpId)
        {
            // Selects every column so ErmittleZeitprofilAusReader can read all the Zeitprofil
            // fields by name from one row.
            string SQL_SELECT_ZEITPROFIL = "SELECT * FROM " + TABELLE_ZEITPROFIL + " WHERE id = @ID";
            Evrolor.Common.Core.Zeitprofil result = null;
            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_ZEITPROFIL;

                command.Parameters.Add("@ID", SqlDbType.BigInt).Value = zpId;

                connection.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    // Only the first row is used; with no row the method returns null rather than
                    // throwing.
                    while (reader.Read())
                    {
                        result = new Evrolor.Common.Core.Zeitprofil();
                        // ZeitprofilId and KtxId both receive the requested id before the
                        // remaining fields are filled from the reader.
                        result.ZeitprofilId = zpId;
                        result.KtxId = zpId;
                        ErmittleZeitprofilAusReader(reader, ref result);
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbErmittleZeitprofil", ex);
            }
            finally
            {
                connection.Close();
            }

            return result;
        }

        /// <summary>
        /// Ermittelt das Zeitprofil aus dem zugeordneten Reader
        /// </summary>
        /// <param name="reader">Datenreader</param>
        /// <param name="zp">Zeit profile</param>
        private static void ErmittleZeitprofilAusReader(SqlDataReader reader, ref Evrolor.Common.Core.Zeitprofil zp)
        {
            // Direct casts: a NULL in any of these columns throws InvalidCastException, which
            // ErmittleZeitprofil logs and wraps.
            zp.Bezeichnung = (string)reader[ZEITPROFIL_BEZEICHNUNG];
            zp.Kurzbezeichnung = (string)reader[ZEITPROFIL_KURZBEZEICHNUNG];
            zp.Kommentar = (string)reader[ZEITPROFIL_KOMMENTAR];
            zp.Aktiv = (bool)reader[ZEITPROFIL_AKTIV];
            zp.Arbeitszeit = (bool)reader[ZEITPROFIL_ARBEITSZEIT];
            zp.VorrangFeiertage = (bool)reader[ZEITPROFIL_VORRANG_FEIERTAGE];
            zp.VorrangSonntag = (bool)reader[ZEITPROFIL_VORRANG_SONNTAG];



            // Montag
            object von = reader[ZEITPROFIL_VON_AZ_MO];
            // Each weekday starts as an empty pair (null, null) and is only filled when both von
            // and bis are non-null; with just one of them set the day stays empty, as if it had no
            // working time.
            object bis = reader[ZEITPROFIL_BIS_AZ_MO];
            UhrzeitPaar uz = new UhrzeitPaar(null, null);

            if (von != DBNull.Value && bis != DBNull.Value)
            {
                // Only DateTime values can be unboxed here; a column returned as another CLR type
                // throws.
                DateTime uzVon = (DateTime)von;
                DateTime uzBis = (DateTime)bis;
                uz = new UhrzeitPaar(uzVon, uzBis);
            }

            zp.AZMontag = uz;

            // Dienstag
            object vonDi = reader[ZEITPROFIL_VON_AZ_DI];
            object bisDi = reader[ZEITPROFIL_BIS_AZ_DI];
            UhrzeitPaar uzDi = new UhrzeitPaar(null, null);

            if (vonDi != DBNull.Value && bisDi != DBNull.Value)
            {
                DateTime uzVon = (DateTime)vonDi;
                DateTime uzBis = (DateTime)bisDi;
                uzDi = new UhrzeitPaar(uzVon, uzBis);
            }

            // The same both-or-nothing rule applies to each remaining weekday and to the pause
            // below.
            zp.AZDienstag = uzDi;

            // Mittwoch
            object vonMi = reader[ZEITPROFIL_VON_AZ_MI];
            object bisMi = reader[ZEITPROFIL_BIS_AZ_MI];
            UhrzeitPaar uzMi = new UhrzeitPaar(null, null);

            if (vonMi != DBNull.Value && bisMi != DBNull.Value)
            {
                DateTime uzVon = (DateTime)vonMi;
                DateTime uzBis = (DateTime)bisMi;
                uzMi = new UhrzeitPaar(uzVon, uzBis);
            }

            zp.AZMittwoch = uzMi;

            // Donnerstag
            object vonDo = reader[ZEITPROFIL_VON_AZ_DO];
            object bisDo = reader[ZEITPROFIL_BIS_AZ_DO];
            UhrzeitPaar uzDo = new UhrzeitPaar(null, null);

            if (vonDo != DBNull.Value && bisDo != DBNull.Value)
            {
                DateTime uzVon = (DateTime)vonDo;
                DateTime uzBis = (DateTime)bisDo;
                uzDo = new UhrzeitPaar(uzVon, uzBis);
            }

            zp.AZDonnerstag = uzDo;

            // Freitag
            object vonFr = reader[ZEITPROFIL_VON_AZ_FR];
            object bisFr = reader[ZEITPROFIL_BIS_AZ_FR];
            UhrzeitPaar uzFr = new UhrzeitPaar(null, null);

            if (vonFr != DBNull.Value && bisFr != DBNull.Value)
            {
                DateTime uzVon = (DateTime)vonFr;
                DateTime uzBis = (DateTime)bisFr;
                uzFr = new UhrzeitPaar(uzVon, uzBis);
            }

            zp.AZFreitag = uzFr;

            // Samstag
            object vonSa = reader[ZEITPROFIL_VON_AZ_SA];
            object bisSa = reader[ZEITPROFIL_BIS_AZ_SA];
            UhrzeitPaar uzSa = new UhrzeitPaar(null, null);

            if (vonSa != DBNull.Value && bisSa != DBNull.Value)
            {
                DateTime uzVon = (DateTime)vonSa;
                DateTime uzBis = (DateTime)bisSa;
                uzSa = new UhrzeitPaar(uzVon, uzBis);
            }

            zp.AZSamstag = uzSa;

            // Sonntag
            object vonSo = reader[ZEITPROFIL_VON_AZ_SO];
            object bisSo = reader[ZEITPROFIL_BIS_AZ_SO];
            UhrzeitPaar uzSo = new UhrzeitPaar(null, null);

            if (vonSo != DBNull.Value && bisSo != DBNull.Value)
            {
                DateTime uzVon = (DateTime)vonSo;
                DateTime uzBis = (DateTime)bisSo;
                uzSo = new UhrzeitPaar(uzVon, uzBis);
            }

            zp.AZSonntag = uzSo;

            // Pause
            object vonPa = reader[ZEITPROFIL_VON_PAUSE];
            object bisPa = reader[ZEITPROFIL_BIS_PAUSE];
            UhrzeitPaar uzPa = new UhrzeitPaar(null, null);

            if (vonPa != DBNull.Value && bisPa != DBNull.Value)
            {
                DateTime uzVon = (DateTime)vonPa;
                DateTime uzBis = (DateTime)bisPa;
                uzPa = new UhrzeitPaar(uzVon, uzBis);
            }

            // The pause uses the same rule: a single NULL boundary leaves Pause as (null, null).
            zp.Pause = uzPa;

            // Dauer
            object dauer = reader[ZEITPROFIL_DAUER];
            // A NULL dauer leaves zp.Dauer at whatever the object already holds; a non-null value
            // must be an int.
            if (dauer != DBNull.Value)
            {
                int dau = (int)dauer;
                zp.Dauer = dau;
            }

            zp.VorrangFeiertage = (bool)reader[ZEITPROFIL_VORRANG_FEIERTAGE];
            zp.VorrangSonntag = (bool)reader[ZEITPROFIL_VORRANG_SONNTAG];
        }

        public static List<Evrolor.Common.Core.Schicht> ErmittleSchichtenAmTag(DateTime tagesdatum, Mitarbeiter mitarbeiter)
        {
            List<Evrolor.Common.Core.Schicht> results = new List<Evrolor.Common.Core.Schicht>();

            // Collects the shifts of every group the employee belongs to on the given day; a shift
            // in two valid groups is added twice, because duplicates are not removed.
            ObservableCollection<Evrolor.Common.Core.GruppenMitarbeiter> gruppenListe = ErmittleGruppenDesMitarbeiters(mitarbeiter);

            foreach (Evrolor.Common.Core.GruppenMitarbeiter g in gruppenListe)
            {
                // Rebuilds the day's clock fields with the membership's own offset, so the
                // comparison uses the same offset on both sides and tagesdatum's Kind is ignored.
                // Example: 08:30 with a GueltigVon offset of +02:00 becomes 08:30+02:00.
                DateTimeOffset tag = new DateTimeOffset(tagesdatum.Year, tagesdatum.Month, tagesdatum.Day, tagesdatum.Hour, tagesdatum.Minute, tagesdatum.Second, tagesdatum.Millisecond, g.GueltigVon.Offset);

                // Both bounds are inclusive, and a null GueltigBis means the membership never
                // ends.
                if (g.GueltigVon <= tag && (g.GueltigBis == null || g.GueltigBis.Value >= tag))
                {
                    // The original tagesdatum is passed on, since each shift rebuilds the day with
                    // its own offset.
                    ObservableCollection<Evrolor.Common.Core.Schicht> schichten = ErmittleSchichtenDerGruppeGueltigAm(g.GruppeId, tagesdatum);

                    foreach (Evrolor.Common.Core.Schicht s in schichten)
                    {
                        results.Add(s);
                    }
                }
            }

            return results;
        }


        public static Evrolor.Common.Core.WorktimeInfo GetWorktime(DateTime tagesdatum, Mitarbeiter mitarbeiter)
        {
            // Unlike the rest of this class, the connection string comes from the user-management
            // connection, and the shift-module flag is read on every call.
            Evrolor.Common.Core.WorktimeInfo result = ArbeitszeitUtil.GetWorktime(tagesdatum, mitarbeiter, SingletoneUM4.Instance.am.IsSchichtenModulAktiv(), SingletoneUM4.Instance.am.Connection.ConnectionString);
            return result;
        }

        private static ObservableCollection<Schicht> ErmittleSchichtenDerGruppeGueltigAm(ulong gruppenId, DateTime tagesdatum)
        {
            ObservableCollection<Schicht> results = new ObservableCollection<Schicht>();

            // Loads every shift of the group, then keeps the ones that apply on the day.
            ObservableCollection<Schicht> schichten = MitarbeiterDB.SchichtenErmitteln(gruppenId);

            foreach (Schicht s in schichten)
            {
                // Rebuilt per shift, because each shift's GueltigVon can carry a different offset.
                DateTimeOffset tag = new DateTimeOffset(tagesdatum.Year, tagesdatum.Month, tagesdatum.Day, tagesdatum.Hour, tagesdatum.Minute, tagesdatum.Second, tagesdatum.Millisecond, s.GueltigVon.Offset);

                // 1) die "normale" Prüfung, ob die Schicht überhaupt gültig ist
                if (s.Aktiv == true && s.GueltigVon <= tag && (s.GueltigBis == null || s.GueltigBis.Value >= tag))
                {
                    // 2) den Schichtversatz prüfen
                    if (!IstTagImSchichtVersatz(s, tag))
                    {
                        results.Add(s);
                    }
                }
            }

            return results;
        }

        public static bool IstTagImSchichtVersatz(Schicht schicht, DateTimeOffset t)
        {
            // Pure pass-through to ArbeitszeitUtil.
            return ArbeitszeitUtil.IstTagImSchichtVersatz(schicht, t);
        }

        public static ObservableCollection<Schicht> SchichtenErmitteln(ulong gruppenId)
        {
            ObservableCollection<Schicht> results = new ObservableCollection<Schicht>();

            // Contexts of type Zeitprofil are expected to be Schicht objects; the foreach cast
            // throws InvalidCastException on any other element.
            ObservableCollection<IGruppenKontext> schichtenListe = ErmittleZugeordneteKontexte(gruppenId, KontextTyp.Zeitprofil);

            foreach (Schicht schicht in schichtenListe)
            {
                results.Add(schicht);
            }

            return results;
        }

        /// <summary>
        /// Ermittelt die einem Mitarbeiter zugeordneten Tätigkeiten
        /// </summary>
        /// <param name="mitarbeiter"></param>
        /// <returns>Lister der Typen</returns>
        public static List<Artikel> ErmittleMitarbeiterZugeordneteTypen(Mitarbeiter mitarbeiter)
        {
            // Unlike ErmittleMitarbeiterNichtZugeordneteTypen, this reads the assignments
            // themselves, so only types the user has with deleted = 0 come back.
            List<Artikel> results = new List<Artikel>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_MITARBEITER_ZUGEORDNETE_TYPEN;

                command.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = mitarbeiter.ID;

                connection.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // The typeId column must arrive as a boxed int; types for which
                        // ErmittleArtikel returns null are left out.
                        int typId = (int)reader["typeId"];
                        Artikel artikel = ZeitTypDB.ErmittleArtikel(typId, null);

                        if (artikel != null)
                        {
                            results.Add(artikel);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDbGetZugeordneteTypen", ex);
            }
            finally
            {
                connection.Close();
            }

            return results;
        }

        /// <summary>
        /// liefert eine Liste sortiert nach der Reihenfolge der Spalten in der Datenbank !!! nicht veränderbar !!!
        /// </summary>
        /// <returns></returns>
        public static List<AuthorisationVM> GetAuthorisationExtraList()
        {
            // Errors are only logged here, so a failure returns an empty or partial list instead
            // of throwing.
            List<AuthorisationVM> results = new List<AuthorisationVM>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_ALLE_AUTHORISATION_EXTRA;

                connection.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // The entry is built from authorisationID with an empty second argument;
                        // rightTyp must be an int column.
                        AuthorisationVM item = new AuthorisationVM((string)reader["authorisationID"], "");
                        item.RightTyp = (int)reader["rightTyp"];
                        // Every entry starts as not allowed; this list holds no user-specific
                        // grants.
                        item.Allowed = false;
                        results.Add(item);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
            finally
            {
                connection.Close();
            }

            return results;
        }

        public static List<KeyValuePair<string, bool>> GetUserHasAuthorization(ulong userId)
        {
            List<KeyValuePair<string, bool>> results = new List<KeyValuePair<string, bool>>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            SqlDataReader reader;
            // key and value live outside the try so the catch can log the last row read; a failure
            // before the first row logs an empty key and true.
            string key = "";
            bool value = true;

            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_ALLE_USER_HAS_AUTHORISATION;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId;

                connection.Open();

                reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        key = (string)reader["authorisationID"];
                        value = (bool)reader["allowed"];

                        KeyValuePair<string, bool> item = new KeyValuePair<string, bool>(key, value);
                        results.Add(item);
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs the user id, last key and value and the number of rows read so far, then
                // the exception, and then rethrows it wrapped.
                AppLogManager.Info("GetUserHasAuthorization Fehler: userId:" + userId.ToString() +
                "; key=" + key +
                "; value=" + value.ToString() +
                "; result.Count=" + results.Count.ToString() +
                "; ...");
                AppLogManager.Error(ex);
                AppLogManager.Info("...");
                throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("GetUserHasAuthorization", ex);
            }
            finally
            {
                connection.Close();
            }

            return results;
        }

        public static string GetUserSettings(ulong userID, UserSettingsEnum setting)
        {
            string akt = setting.ToString();
            // The setting is looked up by the enum member's name, so renaming an enum member
            // changes the key that is read.
            return SingletoneUM4.Instance.am.GetUserSettings(userID, setting.ToString());
        }

        public static string GetUserSettings(UserSettingsEnum setting)
        {
            string akt = setting.ToString();

            // This needs a logged-in user whose object is an EvroLor.UserManagement.User;
            // otherwise the cast throws.
            ulong akt_user_id = SingletoneUM4.Instance.am.LoggedUser.ID;
            // The key is again the enum member's name, read for the logged-in user's id.
            string result = SingletoneUM4.Instance.am.GetUserSettings(akt_user_id, setting.ToString());

            return result;
        }

        public static void SetUserSettings(ulong id, string key, string value)
        {
            // Forwards id, key and value unchanged; the key is a free string here, not the enum
            // name used by GetUserSettings.
            SingletoneUM4.Instance.am.SetUserSettings(id, key, value);
        }

        public static void SetUserSettings(string key, string value)
        {
            // Same requirement as GetUserSettings: a logged-in user of type
            // EvroLor.UserManagement.User must be present.
            ulong id = SingletoneUM4.Instance.am.LoggedUser.ID;
            SingletoneUM4.Instance.am.SetUserSettings(id, key, value);
        }

        public static List<LoginUser> GetLoginUsersForZE(DateTime starDate)
        {
            List<LoginUser> results = new List<LoginUser>();

            SqlCommand command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

            try
            {
                command.Connection = connection;
                command.CommandText = SELECT_LOGIN_USERS_FOR_ZE;

                // starDate is the lower bound for retirementDate: users who retire before it are
                // left out, while users retiring on or after it stay.
                command.Parameters.Add("@RETIREMENT_DATE", SqlDbType.DateTime).Value = starDate;

                connection.Open();

                SqlDataReader reader = command.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        LoginUser lu = new LoginUser();

                        // The names differ in case from the selected columns; SqlDataReader falls
                        // back to a case-insensitive lookup when the exact name is not found.
                        lu.UserId = reader["UserID"].ToLongOrDefault();
                        lu.Surname = reader["Surname"].ToStringOrDefault();
                        lu.Firstname = reader["Firstname"].ToStringOrDefault();
                        lu.LoginName = reader["LoginName"].ToStringOrDefault();
                        lu.LoginPassword = reader["LoginPassword"].ToStringOrDefault();
                        lu.NtSid = reader["NtSid"].ToStringOrDefault();
                        lu.EntryDate = reader["entryDate"].ToDateTimeOrNull();
                        lu.retirementDate = reader["retirementDate"].ToDateTimeOrNull();
                        // isoCardId is read with an explicit default of 0L.
                        lu.ISOCardId = reader["isoCardId"].ToLongOrDefault(0L);

                        results.Add(lu);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                // On failure the method returns null rather than an empty list, so callers must
                // check for null.
                results = null;
            }
            finally
            {
                connection.Close();
            }

            if (results != null)
            {
                // The server's order by firstname is replaced by a current-culture string.Compare
                // on FullName; List.Sort is not stable, so equal names may come out in any order.
                results.Sort(delegate (LoginUser m1, LoginUser m2)
                {
                    return string.Compare(m1.FullName, m2.FullName);
                });
            }

            return results;
        }

    }
}
