/*
 * Provides facade operations that mostly forward to the user-management manager, the settings,
 * employee, department, surcharge, overtime and report services, and the database layers. Requests
 * for organisational units and users go through _UM4Manager and SingletoneUM4. Each user found
 * there is turned into a time-tracking User by LoginDB.GetZeiterfassungUser. Comment operations
 * record a TimeTableAction entry in the time stamp's action history, with the current SQL server
 * time. Break-deduction and auto-worktime settings are read and saved per context level: global
 * with id 0, department with the org unit id, or employee with the user id. The daily target-time
 * calculation builds empty accumulators and a one-day absence snapshot, then hands them to
 * MitarbeiterService.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic.Service;
using Evrolor.Zeiterfassung.Logic.Service.Berichte;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Common.Core.Zeiterfassung.Berichte;
using EvroLor.Utils;
using EvroLor.UserManagement;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Data.Overtime;
using EvroLor.AbsenceManagement;
using Evrolor.Zeiterfassung.Data.Interfaces;
using DateTime = System.DateTime;
using User = Evrolor.Zeiterfassung.Data.User;
using OrganisationalUnit = EvroLor.UserManagement.OrganisationalUnit;

namespace Evrolor.Zeiterfassung.Logic
{
	public abstract partial class AbstractBusinessFacade : IBusinessFacade
	{
        #region Access on organisational units and their sub units
        public List<User> GetVisibleUsersInOrganisationalUnit(Data.OrganisationalUnit orgUnit)
        {
            // Only the users directly in the given unit are returned. The Data unit is rebuilt as
            // a user-management unit from its ID and Name so the manager can query it, and each
            // result is converted through LoginDB into the time-tracking User type.
            List<User> visibleUsers = _UM4Manager.GetUserList(new EvroLor.UserManagement.OrganisationalUnit(orgUnit.ID, orgUnit.Name), 1, 0, false).ConvertAll<User>(usr => { return LoginDB.GetZeiterfassungUser(usr); });
            return visibleUsers;
        }

        public List<User> GetVisibleUsersInOrganisationalUnit(Data.OrganisationalUnit orgUnit, bool childrenIncluded)
        {
            // The direct members are loaded first. This list is also the target that child-unit
            // users are merged into, so it keeps the order of direct members first.
            List<User> visibleUsers = _UM4Manager.GetUserList(new EvroLor.UserManagement.OrganisationalUnit(orgUnit.ID, orgUnit.Name), 1, 0, false).ConvertAll<User>(usr => { return LoginDB.GetZeiterfassungUser(usr); });
            if (childrenIncluded)
            {
                // The sub-units come from the authorised org-unit trees, so only the units that
                // this lookup yields for orgUnit.ID are searched.
                var childs = _UM4Manager.AuthOrgUnits.GetSubOrganisationalUnitInTrees(orgUnit.ID);
                foreach (var child in childs)
                {
                    var childUsers = _UM4Manager.GetUserList(child, 1, 0, false).ConvertAll<User>(usr => { return LoginDB.GetZeiterfassungUser(usr); });
                    foreach (User user in childUsers)
                    {
                        // Users are compared by ID rather than by reference, because each
                        // conversion creates new objects. For example, user 7 who belongs to both
                        // the parent unit and a child unit is added only once. The check scans the
                        // whole list for each candidate, so the cost grows with the product of the
                        // list sizes.
                        if (!visibleUsers.Exists(l => l.ID == user.ID))
                            visibleUsers.Add(user);
                    }
                }
            }
            return visibleUsers;
        }
        
        /// <summary>
        /// Returns a List of organizational units in a nested tree structure 
        /// </summary>
        public List<OrganisationalUnit> GetAllOrganisationalUnitInTree()
        {
            // Id 0 is passed as the starting point, so the result is whatever the authorised trees
            // hold below that root id.
            return _UM4Manager.AuthOrgUnits.GetSubOrganisationalUnitInTrees(0);
        }

        public OrganisationalUnit GetOrganisationalUnitFromTree(int orgUnitId)
        {
            // The authorised trees are tried first. If the unit is not found there, the lookup
            // falls back to the absence manager, which is not restricted to those trees.
            OrganisationalUnit orgUnit = _UM4Manager.AuthOrgUnits.GetOrganisationalUnitByIDInTrees(orgUnitId);
            if (orgUnit == null)
                orgUnit = SingletoneUM4.Instance.am.GetOrganisationalUnitByID(orgUnitId);
            // When no parent is attached, a placeholder with the parent's ID and an empty name is
            // set, so callers can read Parent.ID without a null check. The name of that
            // placeholder must not be relied on.
            if (orgUnit.Parent == null)
                orgUnit.Parent = new OrganisationalUnit(SingletoneUM4.Instance.am.GetParentOrganisationalUnitID(orgUnitId), "");
            return orgUnit;
        }
        #endregion


        /// <summary>
        /// Stores the comment on the panel time stamp first, then logs the change. The entry is
        /// read after the update, so the logged action refers to the stored state.
        /// </summary>
        public void AddCommentToTimeStamp(LoginInfo session, long timeStampID, string comment)
        {
            _databaseClient.UpdatePanelTimeStampComment(timeStampID, comment);
            TimeTableEntry entry = GetTimeStampByID(timeStampID);
            DateTimeOffset SQLTime = GetCurrentSQLTime();
            // The time itself is unchanged, so the old and new values are both the entry's current
            // timestamp. The logged-in user is recorded as both initiator and decider, with the
            // same SQL time for both. The device, IP, software type and client version are taken
            // from the session.
            TimeStampDB.InsertTimeTableAction(new TimeTableAction
            {
                ActionInitiatedUserID = session.LoggedUser.ID, //Benutzer, der Anderung initiiert hat
                ActionInitiatedTimeStamp = SQLTime,
                ActionType = TimeTableActionTypes.CommentInserted,
                ActionState = TimeTableActionStates.NEW,
                ActionDecidedUserID = session.LoggedUser.ID, //entschiedende
                ActionDecidedDateTime = SQLTime,
                TimeTableEntryID = (timeStampID),
                OldEntryValue = entry.TimeStamp,
                NewEntryValue = entry.TimeStamp,
                SoftwareTyp = session.SoftwareTyp, // set source Software für Gerätabfarge und Handlingsrechte der Resource
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = GlobalCache.Instance.serverVersion,
                Comment = comment
            });
        }

        /// <summary>
        /// Unlike the session overload, this one does not call UpdatePanelTimeStampComment. It only
        /// appends a CommentInserted action to the history, and the comment text exists only in
        /// that action. The source device, IP, software type and client version come from
        /// GlobalCache instead of a session.
        /// </summary>
        public void AddCommentToTimeStamp(User user, string appInfo, long ipData, long timeStampID, string comment)
        {
            TimeTableEntry entry = GetTimeStampByID(timeStampID);
            DateTimeOffset SQLTime = GetCurrentSQLTime();
            // The given user is both initiator and decider. The timestamp is copied unchanged into
            // the old and new values, as in the session overload.
            TimeStampDB.InsertTimeTableAction(new TimeTableAction
            {
                ActionInitiatedUserID = user.ID, //Benutzer, der Anderung initiiert hat
                ActionInitiatedTimeStamp = SQLTime,
                ActionType = TimeTableActionTypes.CommentInserted,
                ActionState = TimeTableActionStates.NEW,
                ActionDecidedUserID = user.ID, //entschiedende
                ActionDecidedDateTime = SQLTime,
                TimeTableEntryID = (timeStampID),
                OldEntryValue = entry.TimeStamp,
                NewEntryValue = entry.TimeStamp,
                SoftwareTyp = GlobalCache.Instance.sourceSoftwareTyp, // set source Software für Gerätabfarge und Handlingsrechte der Resource
                SourceDeviceName = GlobalCache.Instance.deviceName,
                SourceIpaddress = GlobalCache.Instance.sourceIp,
                SourceGeretTyp = GlobalCache.Instance.sourceGeretTyp,
                ClientVersion = GlobalCache.Instance.clientVersion,
                ServerVersion = GlobalCache.Instance.serverVersion,
                Comment = comment
            });
        }

        public IEnumerable<TimeTableAction> GetActionHistoryOfTimeStamp(long timeStampID)
        {
            return _databaseClient.GetActionHistoryOfTimeStamp(timeStampID);
        }

        /// <summary>
        /// Time comes from the SQL server rather than the local clock, so history entries written
        /// by different clients share one time base.
        /// </summary>
        public DateTimeOffset GetCurrentSQLTime()
        {
            return GlobalService.GetCurrentSQLTime();
        }


        public List<Abteilung> ErmittleAbteilungen(int appVisible = 1)
        {
            // A null result from the service is replaced by an empty list, so callers can iterate
            // the result without a null check.
            List<Abteilung> abteilungen = AbteilungService.ErmittleAlleAbteilungenHierarchisch(appVisible);
            if (abteilungen == null)
                abteilungen = new List<Abteilung>();
            return abteilungen;
        }

        public Abteilung MitarbeiterNachladen(Abteilung abteilung)
        {
            return MitarbeiterService.MitarbeiterNachladen(abteilung);
        }

        /// <summary>
        /// Ermittelt die Standardeinstellungen, die in der Datenbank als Default hinterlegt sind. Im Environment der Applikation können immer noch Laufzeit-Default-Einstellungen hinterlegt sein. Das Environment der Applikation wird aber nicht vom BusinessFacade beeinflusst.
        /// </summary>
        public GemeinsamenEinstellungen ErmittleStandardEinstellungen(KontextTyp kontextTyp)
        {
            return EinstellungenService.ErmittleStandardEinstellungenDesKontexttyps(kontextTyp);
        }

        public MitarbeiterEinstellungen ErmittleMitarbeiterEinstellungenFuerAdministrierung(ulong kontextid)
        {
            return EinstellungenService.ErmittleMitarbeiterEinstellungenFuerAdministrierung(kontextid);
        }

        public MitarbeiterEinstellungen ErmittleMitarbeiterEinstellungen(ulong kontextid)
        {
            return MitarbeiterService.GetMitarbeiterEinstellungen(kontextid);
        }

        public bool IsOverTime(ulong mitarbeiterId)
        {
            // Employee id 0 returns true at once and never reaches the service.
            if (mitarbeiterId == 0)
                return true;

            return MitarbeiterService.IsOverTime(mitarbeiterId);
        }

        /// <summary>
        /// Überschreibt nur DayBilance und Monthbilance von Einstellungen
        /// </summary>
        public MitarbeiterEinstellungen ErmittleMitarbeiterEinstellungenForTemp(ulong kontextid, Boolean? SwitchAlgemeinEinstellungen, Boolean? SwitchUberstundenEinstellungen)
        {
            return MitarbeiterService.ErmittleMitarbeiterEinstellungenForTemp(kontextid, SwitchAlgemeinEinstellungen, SwitchUberstundenEinstellungen);
        }

        public bool MitarbeiterEinstellungenSpeichern(MitarbeiterEinstellungen einstellungen, Mitarbeiter mitarbeiter)
        {
            return EinstellungenService.MitarbeiterEinstellungenSpeichern(einstellungen, mitarbeiter);
        }

        public AbteilungEinstellungen ErmittleAbteilungsEinstellungenFuerAdministrierung(ulong kontextid)
        {
            // The true flag asks for the administration variant of department settings. The cast
            // relies on the service returning an AbteilungEinstellungen object for
            // KontextTyp.Abteilung, and it throws InvalidCastException otherwise.
            return (AbteilungEinstellungen)EinstellungenService.ErmittleEinstellungen(kontextid, KontextTyp.Abteilung, true);
        }

        public AbteilungEinstellungen ErmittleAbteilungsEinstellungen(ulong kontextid)
        {
            // This is the same lookup as the administration variant, but uses the service's
            // default for the third argument.
            return (AbteilungEinstellungen)EinstellungenService.ErmittleEinstellungen(kontextid, KontextTyp.Abteilung);
        }

        public string GetKontextObjectFullName(Kontext kontext)
        {
            return AbteilungService.GetKontextObjectFullName(kontext);
        }

        /// <summary>
        /// Ermittelt die Abteilungseinstellungen anhand einer OrgUnit-Id
        /// </summary>
        public AbteilungEinstellungen GetAbteilungEinstellungen(ulong abteilungId)
        {
            return AbteilungService.GetAbteilungEinstellungen(abteilungId);
        }

        public AbteilungEinstellungen GetAbteilungEinstellungenForTemp(ulong abteilungId, Boolean? SwitchAlgemeinEinstellungen, Boolean? SwitchUberstundenEinstellungen)
        {
            return AbteilungService.GetAbteilungEinstellungenForTemp(abteilungId, SwitchAlgemeinEinstellungen, SwitchUberstundenEinstellungen);
        }

        public bool AbteilungEinstellungenSpeichern(AbteilungEinstellungen einstellungen, Abteilung abteilung)
        {
            return EinstellungenService.AbteilungEinstellungenSpeichern(einstellungen, abteilung);
        }

        public GlobaleEinstellungen ErmittleGlobaleEinstellungen()
        {
            return EinstellungenService.ErmittleGlobaleEinstellungen();
        }

        /// <summary>
        /// Speichert die Zuschlageinstellungen 
        /// die die <code>ZuschlagEinstellungen</code> Instanz gibt
        /// </summary>
        public void SaveZuschlagEinstellungen(Zuschlag zuschlag)
        {
            ZuschlagService.SaveZuschlagEinstellungen(zuschlag);
        }

        /// <summary>
        /// Ermittelt die Zuschlageinstellungen die
        /// in der Datenbank hinterlegt sind
        /// </summary>
        public ZuschlagEinstellungen GetZuschlagEinstellungen()
        {
            return ZuschlagService.GetZuschlagEinstellungen();
        }

        /// <summary>
        /// Löschen die Zuschlagregel-Einstellung
        /// die ihre ID.
        /// </summary>
        public void DeleteZuschlagEinstellungen(int zuschlagId)
        {
            ZuschlagService.DeleteZuschlagEinstellungen(zuschlagId);
        }

        /// <summary>
        /// Bekommt die Details der Zuschlagregel
        /// die ihre ID.
        /// </summary>
        public void GetZuschlagValidFrom(int zuschlagId)
        {
            ZuschlagService.GetZuschlagValidFrom(zuschlagId);
        }

        /// <summary>
        /// Speichert die Zuschlagsaldo für bestimmtes Mitarbeiter
        /// welche die ID <code>userId</code> hat.
        /// </summary>
        public void SaveZuschlagSaldo(ulong userId, DateTime monat, TimeSpan saldoTax, TimeSpan saldoTaxFree)
        {
            ZuschlagService.SaveZuschlagSaldo(userId, monat, saldoTax, saldoTaxFree);
        }

        /// <summary>
        /// Ermittelt die Zuschlagsaldo für bestimmtes Mitarbeiter
        /// welche die ID <code>userId</code> hat.
        /// </summary>
        public KeyValuePair<TimeSpan, TimeSpan>? GetZuschlagSaldo(ulong userId, DateTime monat)
        {
            return ZuschlagService.GetZuschlagSaldo(userId, monat);
        }

        public List<PausenabzugDefinition> ErmittlePausenGlobalEinstellungStandard()
        {
            // Global settings always use context id 0, since they are not tied to a unit or an
            // employee.
            KontextTyp kontextTyp = KontextTyp.Global;
            return EinstellungenService.ErmittleEinstellungAutoPausenabzuegeStandard(0, kontextTyp);
        }

        public List<PausenabzugDefinition> ErmittlePausenAbteilungEinstellungStandard(int OrgUnitId)
        {
            KontextTyp kontextTyp = KontextTyp.Abteilung;
            // A negative org unit id is clamped to 0 before the cast. Without the clamp, casting a
            // negative int to ulong would wrap around to a very large id. For example, -1 would
            // become 18446744073709551615.
            if (OrgUnitId < 0)
                OrgUnitId = 0;
            return EinstellungenService.ErmittleEinstellungAutoPausenabzuegeStandard((ulong)OrgUnitId, kontextTyp);
        }

        public List<PausenabzugDefinition> ErmittlePausenMitarbeiterEinstellungStandard(ulong userId)
        {
            KontextTyp kontextTyp = KontextTyp.Mitarbeiter;
            return EinstellungenService.ErmittleEinstellungAutoPausenabzuegeStandard(userId, kontextTyp);
        }

        /// <summary>
        /// Ermittel die Soll-Arbeitszeit von an spezifischen Tag.
        /// </summary>
        public TimeSpan GetSollArbeitsZeit(AbsenceUser user, System.DateTime tag, bool ohneGleichZeit = false, ulong ohneCalendarEntryId = 0)
        {
            try
            {
                // The employee and their settings are loaded by user.ID, so a missing employee
                // throws here and ends in the catch block, which returns zero.
                Mitarbeiter ma2 = MitarbeiterService.GetMitarbeiter(user.ID);
                List<ZeiterfassungZeitstempel> tageszeitstempel = null;
                // These accumulators start at zero or null and are passed by ref into
                // ErmittleTagesdaten. This method discards them and keeps only the returned target
                // time.
                TimeSpan arbeitszeitGesamt = new TimeSpan(0);
                TimeSpan sollarbeitszeit = new TimeSpan(0);
                double arbeitszeitGesamtDouble = 0;
                double anzahlTage = 0;
                TimeSpan gutschriftFeiertag = new TimeSpan(0);
                TimeSpan gutschriftArztbesuch = new TimeSpan(0);
                TimeSpan gutschriftKrankheit = new TimeSpan(0);
                TimeSpan bezahlteAbwesendheitGutschrift = new TimeSpan(0);
                ZuschlagWerte zuschlagWerte = null;
                // Holidays are looked up for this user through the user-management manager, so
                // each user gets their own holiday calendar.
                List<CalendarDate> feiertage = UM4Manager.GetHolidayListOfUser(user);

				Data.Einstellungen.MitarbeiterEinstellungen maEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(ma2.ID);
				DateTime yesterdayDate = DateTime.Now.AddDays(-1);
                // Despite its name, beforeYesterdayDate holds the last millisecond of yesterday.
                // For example, if the method runs at 10:00 on a Friday, the value is Thursday
                // 23:59:59.999.
                DateTime beforeYesterdayDate = new DateTime(yesterdayDate.Year, yesterdayDate.Month, yesterdayDate.Day, 23, 59, 59, 999);

                // Both flags are passed as false, so the day is handled as not closed and with no
                // holiday credit already applied.
                bool abgeschlossenerTag = false;
                bool feiertagAngerechnet = false;

                // The time of day is dropped. Midnight is then used as both the start and end of
                // the calendar query, which limits the absence data to that single day.
                DateTime tagTMP = new DateTime(tag.Year, tag.Month, tag.Day, 0, 0, 0, 0);
                // The ohneCalendarEntryId and ohneGleichZeit arguments go into the day's absence
                // snapshot. The numeric id defaults to 0.
                CalendarEntrysTagesDaten tagesAbsenceDaten = new CalendarEntrysTagesDaten(SingletoneUM4.Instance.am.GetCalendarEntriesOfUsers(new List<AbsenceUser>() { user }, tagTMP, tagTMP, true, true, true, false, false), ohneCalendarEntryId, ohneGleichZeit);
                // Of the whole day's data, only SollTagesarbeitszeit is returned.
                return MitarbeiterService.ErmittleTagesdaten(ma2, user, tag, 
                                                        ref tageszeitstempel, ref arbeitszeitGesamt, ref sollarbeitszeit, ref arbeitszeitGesamtDouble, ref anzahlTage, ref gutschriftFeiertag, ref gutschriftArztbesuch, ref gutschriftKrankheit, ref zuschlagWerte,
                                                        feiertagAngerechnet, bezahlteAbwesendheitGutschrift, feiertage, maEinstellungen, beforeYesterdayDate,
                                                        tagesAbsenceDaten, abgeschlossenerTag).SollTagesarbeitszeit;
			}
			catch 
            {
                return new TimeSpan(0);
			}
		}

        public List<PausenabzugDefinition> ErmittlePausenGlobalEinstellungJugendlichen()
        {
            // This is the youth break-deduction variant, and the global level again uses context
            // id 0.
            KontextTyp kontextTyp = KontextTyp.Global;
            return EinstellungenService.ErmittleEinstellungAutoPausenabzuegeJugendlichen(0, kontextTyp);
        }

        public List<PausenabzugDefinition> ErmittlePausenAbteilungEinstellungJugendlichen(int OrgUnitId)
        {
            KontextTyp kontextTyp = KontextTyp.Abteilung;
            // The org unit id is cast to ulong directly, without the clamp used by the standard
            // variant.
            return EinstellungenService.ErmittleEinstellungAutoPausenabzuegeJugendlichen((ulong)OrgUnitId, kontextTyp);
        }

        public List<PausenabzugDefinition> ErmittlePausenMitarbeiterEinstellungJugendlichen(ulong userId)
        {
            KontextTyp kontextTyp = KontextTyp.Mitarbeiter;
            return EinstellungenService.ErmittleEinstellungAutoPausenabzuegeJugendlichen(userId, kontextTyp);
        }

        public List<PausenabzugDefinition> ErmittleEinstellungKurzPausen()
        {
            return EinstellungenService.ErmittleEinstellungKurzPausen();
        }

        public bool GlobalEinstellungAutoPausenabzuegeStandardSpeichern(List<PausenabzugDefinition> paDefinitionen)
        {
            KontextTyp kontextTyp = KontextTyp.Global;
            // Global standard break deductions are saved under context id 0, which matches the id
            // used when reading them.
            return EinstellungenService.EinstellungAutoPausenabzuegeStandardSpeichern(paDefinitionen, 0, kontextTyp);
        }

        public bool AbteilungEinstellungAutoPausenabzuegeStandardSpeichern(List<PausenabzugDefinition> paDefinitionen, int orgUnitId)
        {
            KontextTyp kontextTyp = KontextTyp.Abteilung;
            // The int org unit id is cast to ulong here to fit the service's context id type.
            return EinstellungenService.EinstellungAutoPausenabzuegeStandardSpeichern(paDefinitionen, (ulong)orgUnitId, kontextTyp);
        }

        public bool MitarbeiterEinstellungAutoPausenabzuegeStandardSpeichern(List<PausenabzugDefinition> paDefinitionen, ulong userId)
        {
            KontextTyp kontextTyp = KontextTyp.Mitarbeiter;
            return EinstellungenService.EinstellungAutoPausenabzuegeStandardSpeichern(paDefinitionen, userId, kontextTyp);
        }

        public bool GlobalEinstellungAutoPausenabzuegeJugendlicheSpeichern(List<PausenabzugDefinition> paDefinitionen)
        {
            KontextTyp kontextTyp = KontextTyp.Global;
            // Youth break definitions for the global level are saved under context id 0, like the
            // standard ones.
            return EinstellungenService.EinstellungAutoPausenabzuegeJugendlicheSpeichern(paDefinitionen, 0, kontextTyp);
        }

        public bool AbteilungEinstellungAutoPausenabzuegeJugendlicheSpeichern(List<PausenabzugDefinition> paDefinitionen, int orgUnitId)
        {
            KontextTyp kontextTyp = KontextTyp.Abteilung;
            return EinstellungenService.EinstellungAutoPausenabzuegeJugendlicheSpeichern(paDefinitionen, (ulong)orgUnitId, kontextTyp);
        }

        public bool MitarbeiterEinstellungAutoPausenabzuegeJugendlicheSpeichern(List<PausenabzugDefinition> paDefinitionen, ulong userId)
        {
            KontextTyp kontextTyp = KontextTyp.Mitarbeiter;
            return EinstellungenService.EinstellungAutoPausenabzuegeJugendlicheSpeichern(paDefinitionen, userId, kontextTyp);
        }

        public bool EinstellungKurzPausenSpeichern(List<PausenabzugDefinition> paDefinitionen)
        {
            return EinstellungenService.EinstellungKurzPausenSpeichern(paDefinitionen);
        }

        public void AktualisierungMonatzwischenstaendeAlleMitarbeiterAlleNichtAbgeschlMonate()
        {
            // The arguments 1 and 0 are passed to GetUserList unchanged, so only the users
            // returned for them are refreshed.
            List<AbsenceUser> userList = SingletoneUM4.Instance.am.GetUserList(1, 0);
            foreach (AbsenceUser user in userList)
            {
                // Each user is maintained in a separate service call. The run time grows with the
                // number of users, and an exception for one user stops the loop for the rest.
                UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(user.ID);
            }
        }

        public void AktualisierungMonatzwischenstaendeAlleNichtAbgeschlMonate(long maId)
        {
            // The long employee id is cast to ulong for the overtime service, so a single employee
            // is refreshed the same way as in the loop over all users.
            UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen((ulong)maId);
        }

        public ObservableCollection<AutoWorktimeDefinition> ErmittleEinstellungAutoArbeitszeiten(ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenService.ErmittleEinstellungAutoArbeitszeiten(kontextId, kontextTyp);
        }

        public bool EinstellungAutoArbeitszeitenSpeichern(List<AutoWorktimeDefinition> awDefinitionen, ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenService.EinstellungAutoArbeitszeitenSpeichern(awDefinitionen, kontextId, kontextTyp);
        }

        /// <summary>
        /// Globale Einstellungen werden immer mit kontextId = 0 gespeichert, da diese Einstellung nicht selektiv pro Organisationseinheit oder Mitarbeiter überschrieben sind.
        /// Die ermittelten Defaultwerte werden nicht level weise gefunden, sondern die globalen Einstellungen überschreiben auf jeder Ebene die Entscheidungen des jeweiligen Vorgesetzten.
        /// Es werden aber nicht überschriebene Defaultwerte in untere Ebenen durchgereicht.
        /// </summary>
        public bool GlobaleEinstellungenSpeichern(GlobaleEinstellungen einstellungen)
        {
            return EinstellungenService.GlobaleEinstellungenSpeichern(einstellungen);
        }
        #region Berichte


        public MonatsAllWerte GetData4Monatsbericht(ulong mitarbeiterId, DateTime monat)
        {
            return MonatsberichtService.getMonatsberichtTageEinzeln(mitarbeiterId, monat);
        }


        public MonatsAllWerte GetData4Monatsbericht(Mitarbeiter mitarbeiter, DateTime monat, bool isZuschlagNeed)
        {
            // These flags start as false and are passed to the service. The values written back
            // through the ref parameters are not returned, and maximaleArbeitszeitUeberschritten
            // is passed by value as false.
            bool fehlendeArbeitszeit = false;
            bool maximaleArbeitszeitUeberschritten = false;
            bool fehlendeEndzeit = false;

            return MonatsberichtService.getMonatsberichtTageEinzeln(mitarbeiter, monat, maximaleArbeitszeitUeberschritten, isZuschlagNeed,
                                                                        ref fehlendeArbeitszeit,
                                                                        ref fehlendeEndzeit, false);
		}

        /// <summary>
        /// Ermittelt die Monatsarbeitszeit anhand der Soll-Wochenarbeitszeit (Vollzeit 40)
        /// </summary>
        public double BerechneMonatsArbeitszeit(DateTime referenzTagAnfang)
        {
            // The reference day and the fixed value 8.0 are the only inputs, so the result depends
            // only on the month of referenzTagAnfang.
            return MonatsberichtService.BerechneMonatsArbeitszeit(referenzTagAnfang, 8.0);
        }

        public UeberstundenMonatswerte BerechneUeberstundenAktuell(double ueUebertrag, double diffAzSoll, double ueVerfall, double? ueMax, bool minusDifferenzAnrechnen, double? ueKontoMax, UeberstundenEntnommen entnommeneUeberstunden, StringHashMap verfallenDaten)
        {
            return MonatsberichtService.BerechneUeberstundenAktuell(ueUebertrag, diffAzSoll, ueVerfall, ueMax, minusDifferenzAnrechnen, ueKontoMax, entnommeneUeberstunden, verfallenDaten);
        }


        public StringHashMap GetMonatsberichtPdfPfad(Mitarbeiter mitarbeiter, DateTime monat, int LCID, bool isZuschlagNeed, bool industrieZeit)
        {
            return MonatsberichtService.getPfadDesPDFMonatsberichts(mitarbeiter, monat, LCID, isZuschlagNeed, industrieZeit);
        }

        public StringHashMap GetVerfallenDaten(ulong mitarbeiterId, DateTime monat)
        {
            return UeberstundenDB.GetVerfallenDaten(mitarbeiterId, monat);
        }

        public StringHashMap GetBericht(BasisBerichtOptionen bOpt, StringHashMap I18N)
        {
            return BerichtService.GetBericht(bOpt, I18N);
        }

        public StringHashMap GenerateMonatsberichtAbteilungen(ObservableCollection<AbteilungListItemObject> currentAbteilungEntries, DateTime monat)
        {
            // The employee who is currently logged in is looked up on every call and passed along,
            // so the report is generated for that employee's context.
            return MonatsberichtService.GenerateMonatsberichtAbteilungen(currentAbteilungEntries, monat, Logic.Service.MitarbeiterService.ErmittleAktuellEingeloggtenMitarbeiter());
        }
        /// <summary>
		/// ErmittleAktuellEingeloggtenMitarbeiter
		///
		/// Ermittelt den aktuell über WindowsLogin eingeloggten Mitarbeiter
		/// </summary>
		public Mitarbeiter ErmittleAktuellEingeloggtenMitarbeiter()
        {
            return MitarbeiterService.ErmittleAktuellEingeloggtenMitarbeiter();
        }
        #endregion


        /// <summary>
        /// Get all supervisors of a user.
        /// A supervisor is described as a user with the Leader-Role,
        /// the depament of the user is in his responsibility.
        /// </summary>
        /// <param name="u">User object which the supervisers will be looked for. Only the id of the user object is used for the request.</param>
        /// <returns>A list of user objects whith the Leader-Role and whos respobsibility contains the given user.</returns>
        public List<User> GetLeadersForUser(User u)
        {
            // Only the ID of the given User is used to reload the user from user management, with
            // the listed flags. Other fields of u have no effect.
            AbsenceUser user = _UM4Manager.GetUser((ulong)u.ID, false, false, true, false, false);
            // Each leader returned by user management is converted through LoginDB, so the result
            // uses the time-tracking User type, like the org-unit queries above.
            return _UM4Manager.GetLeadersForUser(user).ConvertAll<User>(usr => { return LoginDB.GetZeiterfassungUser(usr); });
        }

        public AbsenceUser GetUser(ulong mitarbeiterId)
        {
            return MitarbeiterService.GetUser(mitarbeiterId);
        }

    }
}
