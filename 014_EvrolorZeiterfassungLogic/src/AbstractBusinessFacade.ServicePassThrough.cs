/*
 * Part of the business facade: it validates and writes overtime calendar entries through the UM4
 * manager, cancels them, and gathers the manager's last-action messages into one text. Creating an
 * entry runs a fixed chain: load the types, run the rights test, then for absence days run the
 * deputy collision and priority tests, and finally do CREATE followed by APPROVAL or APPLICATION,
 * or CHANGE. After a successful create or cancel, the shadow working-time balance and the
 * surcharges are recalculated. Most other members hand their arguments unchanged to service
 * objects, the database client, the global cache or the licence service, and return their results.
 * Two private helpers convert double values into a time string or a tick count.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Logic.Service;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using Evrolor.Common;
using EvroLor.AbsenceManagement;
using EvroLor.UserManagement;
using EvroLor.Utils;
using EvroLor.Utils.Licence;

namespace Evrolor.Zeiterfassung.Logic
{
    public abstract partial class AbstractBusinessFacade : Data.Interfaces.IBusinessFacade
    {
        #region Sync- Und CalendarEntryService
        
        /// <summary>
        /// 
        /// Ruft das UM4Manager Assembly auf und erzeugt einen Eintrag im Kalender.
        /// 
        /// </summary>
        /// <param name="calEntry">Zu erzeugender Kalender - Eintrag</param>
        /// <returns>ID des Eintrags bei Erfolg, 0 bei Fehlschlag</returns>
        public ulong CreateOvertimeEntryInUM4(CalendarEntry calEntry, Dictionary<string,string> resDict, ref string errormsg)
        {
            // The returned text is thrown away here; the messages used for errormsg are read after
            // the rights and collision tests below.
            GetLastActionInfoMessage();
            ulong resId = 0;
            string lastmessage = "";
            // The types are copied into a new list ordered by ascending ID, so the lookup by
            // CalClass below finds the lowest-ID match first.
            CalendarEntryTypeList calTypes = _UM4Manager.GetCalendarEntryTypes();
            CalendarEntryTypeList myTypes = new CalendarEntryTypeList();
            myTypes.AddRange(calTypes.OrderBy(e => e.ID));
            // If no loaded type is marked IstAusZahlung, the method returns 0 at once: calEntry is
            // left unchanged and errormsg is not set.
            if (!myTypes.Any(et => et.IstAusZahlung))
            {
                return resId;
            }
            // The incoming UserID is replaced by a fully loaded user object; this object is needed
            // later for the rights test and the deputy filter.
            calEntry.User = _UM4Manager.GetUser(calEntry.UserID, false, false, true, false, false, 1);
            // An empty deputy is assigned, so the entry is written without a real deputy.
            calEntry.Deputy = new AbsenceUser();
            // The caller's Type is swapped for the loaded type with the same CalClass; if several
            // share that class, the one with the lowest ID wins because of the ordering above.
            calEntry.Type = myTypes.Where(et => et.CalClass == calEntry.Type.CalClass).FirstOrDefault();
            calEntry.Type.DeputyActivation = DeputyTypesOfActivation.NONE; // damit es kein Problem mit der Vertretung gibt


            // The entry's own user is the only affected user passed to the rights and deputy
            // checks.
            List<AbsenceUser> resUserList = new List<AbsenceUser> { calEntry.User };
            string NextState = null;
            // Only checks whether the user may do APPROVAL; the answer later decides between
            // APPROVAL and APPLICATION after CREATE.
            bool userCanConfirm = _UM4Manager.CheckCalendarEntryAction(calEntry, "APPROVAL", false, ref NextState, false, false);
            // Both Error and WarningAllow stop creation; the manager's collected messages are
            // returned through errormsg and the result is 0.
            EntryCreationWarningLevel lastTestResult = _UM4Manager.TestEntryCreateRights(calEntry, calEntry.User, resUserList);
            if (lastTestResult.HasFlag(EntryCreationWarningLevel.Error) || lastTestResult.HasFlag(EntryCreationWarningLevel.WarningAllow))
            {
                errormsg = GetLastActionInfoMessage();
                return 0;
            }
            // The deputy collision test and the priority test run only for entries of class
            // ZE_MOD_ABSENCE_DAYS; other classes go straight to writing.
            if (calEntry.Type.CalClass == "ZE_MOD_ABSENCE_DAYS")
            {
                // Loads deputy entries for the user in the entry's time span; the next line keeps
                // only those where this user is the deputy.
                CalendarEntryList existingDeputyEntries = _UM4Manager.GetCalendarEntriesOfDeputies(resUserList, calEntry.EntryStart, calEntry.EntryEnd, true, false, false);
                CalendarEntryList relevantDeputyEntriesInternal = new CalendarEntryList();
                relevantDeputyEntriesInternal.AddRange(existingDeputyEntries.Where(depEntry => depEntry.Deputy.ID == calEntry.User.ID));
                // Flags are ORed into the running result, so a warning from an earlier test stays
                // set for the later checks.
                lastTestResult |= _UM4Manager.TestForDeputyCollisions(calEntry, calEntry.User, relevantDeputyEntriesInternal);
                if (lastTestResult.HasFlag(EntryCreationWarningLevel.Error) || lastTestResult.HasFlag(EntryCreationWarningLevel.WarningAllow))
                {
                    errormsg = GetLastActionInfoMessage();
                    return 0;
                }
                #region prio testen
                // The priority check also gets resDict; its flags are merged and judged by the
                // same Error or WarningAllow rule.
                lastTestResult |= CheckCalenderEntryPrio(calEntry, resDict);
                if (lastTestResult.HasFlag(EntryCreationWarningLevel.Error) || lastTestResult.HasFlag(EntryCreationWarningLevel.WarningAllow))
                {
                    errormsg = GetLastActionInfoMessage();
                    return 0;
                }
                #endregion prio testen
            }

            // errormsg is filled even when all tests pass, so a successful call can still return
            // notes or warnings to the caller.
            errormsg = GetLastActionInfoMessage();
            if (lastTestResult.HasFlag(EntryCreationWarningLevel.Error))
            {
                return 0;
            }

            lastmessage = "";
            // ID 0 means a new entry: it is created first, then moved on by a second action. Any
            // other ID is written as a CHANGE of the existing entry.
            if (calEntry.ID == 0)
            {
                // hier die aktion ausführen, die für den gewählten Eintragstyp konfiguriert ist, also APPLICATION, APPROVAL usw.
                // erst kommt Create raus, dann die aktion
                calEntry.ID = _UM4Manager.SetCalendarEntry(calEntry, "CREATE", false, ref lastmessage);
                // Waits a quarter of a second between the CREATE call and the follow-up action,
                // which uses the ID that CREATE stored in calEntry.ID.
                Thread.Sleep(250);
                string resActionEx = userCanConfirm ? "APPROVAL" : "APPLICATION";
                if (!string.IsNullOrEmpty(resActionEx))
                {
                    // calEntry.ID is overwritten with the follow-up action's result, so a 0 here
                    // makes the whole method return 0 even though CREATE succeeded.
                    calEntry.ID = _UM4Manager.SetCalendarEntry(calEntry, resActionEx, false, ref lastmessage);
                }
            }
            else
            {
                calEntry.ID = _UM4Manager.SetCalendarEntry(calEntry, "CHANGE", false, ref lastmessage);
            }

            // The balance and surcharge updates run only when the final write gave a positive ID,
            // and both are computed for the user and the entry's start date.
            if(calEntry.ID > 0)
            {
                UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(calEntry.UserID, calEntry.EntryStart);
                ZuschlagService.ZuschlagBerechnung(calEntry.UserID, calEntry.EntryStart);
            }

            return calEntry.ID;
        }

        /// <summary>
        /// 
        /// Ruft das UM4Manager Assembly auf und liefert alle Meldungen zurück, die bei der letzten Aktion ausgegeben wurden
        /// </summary>
        /// <returns>String mit allen Meldungen</returns>
        public string GetLastActionInfoMessage()
        {
            // Builds one line per message, as "UserFullName: LongText" followed by CRLF. Two
            // messages give "A: x\r\nB: y\r\n", and an empty list gives an empty string.
            string resString = string.Empty;
            List<ActionMessageEX> resMessages = new List<ActionMessageEX>();
            resMessages = _UM4Manager.GetLastActionInfo();

            foreach (ActionMessageEX actionMessage in resMessages)
            {
                // All four known types, ERROR, NOTE, WARNING and MESSAGE, are formatted the same
                // way, so the output does not show a message's type.
                switch (actionMessage.ActionType)
                {
                    case AType.ERROR:
                        resString = resString + actionMessage.AssociatedUser.UserFullName + ": " + actionMessage.LongText + "\r\n";
                        break;
                    case AType.NOTE:
                        resString = resString + actionMessage.AssociatedUser.UserFullName + ": " + actionMessage.LongText + "\r\n";
                        break;
                    case AType.WARNING:
                        resString = resString + actionMessage.AssociatedUser.UserFullName + ": " + actionMessage.LongText + "\r\n";
                        break;
                    case AType.MESSAGE:
                        resString = resString + actionMessage.AssociatedUser.UserFullName + ": " + actionMessage.LongText + "\r\n";
                        break;
                    // Any other message type is left out of the returned text and only written to
                    // the console.
                    default:
                        Console.WriteLine("Default case");
                        break;
                }
            }
            return resString;
        }

        /// <summary>
        /// 
        /// Ruft das UM4Manager Assembly auf und löscht einen bestehenden Kalender - Eintrag.
        /// 
        /// </summary>
        /// <param name="calendarId">CalenderEntryID</param>
        /// <returns>true bei Erfolg, false bei Misserfolg</returns>
        public bool DeleteCalendarEntryInUM4(ulong calendarId)
        {
            // ID 0 is treated as nothing to delete and counts as success without calling the
            // manager.
            if (calendarId == 0)
            {
                return true;
            }

            bool res = true;
            string transitionHint = "";
            CalendarEntry calendarEntry = _UM4Manager.GetCalendarEntryByID(calendarId, true);
            // Deleting means applying the CANCELATION transition to the loaded entry;
            // transitionHint receives the manager's text but is not returned.
            var resId = _UM4Manager.SetCalendarEntry(calendarEntry, "CANCELATION", false, ref transitionHint);

            // Surcharges for the entry's user and start date are recalculated whether or not the
            // cancellation succeeded.
            ZuschlagService.ZuschlagBerechnung(calendarEntry.UserID, calendarEntry.EntryStart);


            // A returned ID of 0 is the only case reported as failure.
            if (resId == 0)
            {
                res = false;
            }
            return res;
        }

        /// <summary>
        /// bei nächtlicher Synkro ausgeführt (einmal am Nachmittag) 
        /// "SyncIssues"
        /// - Fehlende Stempel (alle Mitarbeiter die nicht abgemeldet sind)
        /// - Vergessene Ab-/Anmeldungen für Pausen und Dienstgang => SyncIssue in den PausenSync hinzufügen
        /// - Abmeldung nach Feierabend
        /// "Warnings"
        /// - Feierschicht
        /// - Überstunden
        /// - Arbeitszeitbetrug (Mitarbeiter der noch nicht in Pausen ist, aber 15 min eingeloggt ist)
        /// </summary>
        /// <param name="tag">der zu prüfende Tag</param>
        public void CheckIssuesAndCreateMessages(DateTimeOffset tag)
        {
            // The daily checks listed above are done by the sync service; the facade only passes
            // the day through.
            SyncService.CheckIssuesAndCreateMessages(tag);
        }

        /// <summary>
        /// regelmäßig ausgeführt wenn Warnings eingestellt sind (im Abstand der Warningmail aus Parameter)
        /// "SyncIssues"
        /// - Vergessene Ab-/Anmeldungen für Pausen und Dienstgang => SyncIssue in den PausenSync hinzufügen
        /// "Warnings"
        /// - Feierschicht
        /// - Überstunden
        /// - Arbeitszeitbetrug (Mitarbeiter der noch nicht in Pausen ist, aber 15 min eingeloggt ist)
        /// </summary>
        /// <param name="zeitpunkt">der zu prüfende Zeitpunkt</param>
        public void CheckIssuesAndCreateMessagesShortTerm(DateTimeOffset zeitpunkt)
        {
            // Short-term variant for one point in time, also handed to the sync service unchanged.
            SyncService.CheckIssuesAndCreateMessagesShortTerm(zeitpunkt);
        }
        #endregion Sync- Und CalendarEntryService


        #region ZahlungAbfeiernService

        #endregion ZahlungAbfeiernService

        #region TimestampRecord
        public ObservableCollection<CalendarEntry> GetPaymentsAndLeisureBalancing (Mitarbeiter mitarbeiter, int UeEintragArt, DateTime? von, DateTime? bis, bool nurMit0Stunden)
        {
            // The filters, employee, entry kind, optional from/to dates and the zero-hours flag,
            // are passed unchanged to the payment and leisure service.
            return ZahlungAbfeiernService.GetPaymentsAndLeisureBalancing(mitarbeiter, UeEintragArt, von, bis, nurMit0Stunden);
        }

        public StringHashMap GetZahlungsuebersichtBerichtPdfPfad(Mitarbeiter mitarbeiter, int UeEintragArt, DateTime? von, DateTime? bis, bool nurMit0Stunden, bool isSuite = false, string sortColumn = null, ListSortDirection sortDirection = ListSortDirection.Ascending)
        {
            // Same filters as above plus the report options; the service returns the PDF path
            // information in a StringHashMap.
            return ZahlungAbfeiernService.GetZahlungsuebersichtBerichtPdfPfad(mitarbeiter, UeEintragArt, von, bis, nurMit0Stunden, isSuite, sortColumn, sortDirection);
        }
        #endregion TimestampRecord

        public void SchattenArbeitszeitsaldoPflegen(ulong mitarbeiterId, DateTime date)
        {
            // Calls the on-demand balance update, the same one used after a successful overtime
            // entry write.
            UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(mitarbeiterId, date);
        }

        public void SchattenArbeitszeitsaldoNachCalEntry(CalendarEntry calEntry)
        {
            // Lets the overtime service derive the shadow balance update from the calendar entry
            // itself, not from a user and a date.
            UeberstundenService.SchattenArbeitszeitsaldoNachCalEntry(calEntry);
        }

        #region HistorischeArbeitszeitService
        public Common.ArbeitszeitDefinition ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(ulong userId, DateTime tag)
        {
            // Gets the working-time definition valid for the user on the given day from the
            // workday service.
            return ArbeitstagService.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(userId, tag);
        }
        #endregion HistorischeArbeitszeitService

        #region MitarbeiterService

        public TimeTableEntry GetLastCheckOfUser(Data.User user)
        {
            // Read-only queries and the paused-state update in this region go straight to the
            // database client, with no other service in between.
            return _databaseClient.GetLastCheckOfUser(user);
        }

        public long? GetLastCheckInStamp(long userId, int isStart = 0)
        {
            // isStart defaults to 0 and reaches the database client unchanged.
            return _databaseClient.GetLastCheckInStamp(userId, isStart);
        }
        
        public long? GetLastStartProjektStamp(long userId)
        {
            return _databaseClient.GetLastStartProjektStamp(userId);
        }

        /// <summary>
        /// searches for tiimestamps by id
        /// </summary>
        /// <param name="timeStampID">primary key (bigint), given back with issues</param>
        /// <returns>timestampt</returns>

        public TimeTableEntry GetTimeStampByID(long timeStampID)
        {
            return _databaseClient.GetTimeStampByID(timeStampID);
        }

        public TimeTableType GetTimeTypeByID(int typeID)
        {
            return _databaseClient.GetTimeTypeByID(typeID);
        }

        public void UpdatePausedState(Data.User user, bool isPaused, TimeTableType type)
        {
            _databaseClient.UpdatePausedState(user, isPaused, type);
        }

        /// <summary>
        /// Turns a number of hours into "hh:mm". Seconds above 31 round up to the next minute:
        /// 2.009 hours is 2 h 0 min 32 s and gives "02:01". Whole days are dropped, so 25.5 gives
        /// "01:30".
        /// </summary>
        private string DatePickerValueToString(double value)
        {
            TimeSpan sectime = TimeSpan.FromHours(value);
            // Rebuilds the time from hours and minutes only, dropping days, seconds and
            // milliseconds before the rounding step.
            TimeSpan t = new TimeSpan(sectime.Hours, sectime.Minutes, 0);
            if (sectime.Seconds > 31)
            {
                t = t.Add(new TimeSpan(0, 0, 60));
            }
            // The first five characters of the "hh:mm:ss" text are the hours and minutes.
            return t.ToString().Substring(0, 5);
        }
        /// <summary>
        /// Converts a day count with a fractional time part into ticks. It scales to milliseconds,
        /// rounds, adjusts negatives, adds a fixed offset, range-checks and multiplies by
        /// TimeSpan.TicksPerMillisecond.
        /// </summary>
        internal static Int64 DoubleDateToTicks(double value)
        {
            // Inputs outside the accepted day range are rejected before the multiplication with an
            // ArgumentException.
            if (value >= 2958466 || value <= -657435) throw new ArgumentException("Not a valid value");
            // One day is 86,400,000 ms. Adding ±0.5 before the cast, which truncates toward zero,
            // rounds half away from zero: 1.5 days gives 129,600,000 ms.
            Int64 millis = (Int64)(value * 1000 * 3600 * 24 + (value >= 0 ? 0.5 : -0.5));
            // For negative input, the part of a day is counted forward from the whole-day part.
            // For -1.25, -108,000,000 has remainder -21,600,000, and subtracting twice that gives
            // -64,800,000.
            if (millis < 0) millis -= (millis % (1000 * 3600 * 24)) * 2;
            Int64 jDate = millis + 59926435200000L;
            // The shifted millisecond value is checked again, with an ArgumentException outside
            // the range. For 1.5 days it is 59,926,564,800,000, which gives
            // 599,265,648,000,000,000 ticks.
            if (jDate < 0 || jDate >= 315537897600000) throw new ArgumentException("Not a valid value");
            return jDate * TimeSpan.TicksPerMillisecond;
        }

        public OrganisationalUnitList GetOrganisationalUnitListOfLoggedUser()
        {
            // Asks the manager for the organisational units of the user it reports as logged in.
            return UM4Manager.GetOrganisationalUnitListOfUser(UM4Manager.LoggedUser);
        }

        /// <summary>
        /// Orders time-table entries by their TimeStamp in ascending order.
        /// </summary>
        private class TimeBasedTimeTableEntryComparer : Comparer<TimeTableEntry>
        {
            public override int Compare(TimeTableEntry x, TimeTableEntry y)
            {
                // DateTimeOffset.Compare compares the UTC instants, so entries with different
                // offsets are ordered by the actual moment.
                return DateTimeOffset.Compare(x.TimeStamp, y.TimeStamp);
            }
        }

        public Common.MonatsAllWerte GetUeberstundenMonatswerte(Data.Mitarbeiter mitarbeiter, DateTime monath, bool isZuschlagNeed)
        {
            // Forwards the surcharge flag, so the caller decides whether surcharge values are part
            // of the month values.
            return MonatsWerteService.GetMonatsWerte(mitarbeiter, monath, isZuschlagNeed);
        }

        #endregion MitarbeiterService

        #region receptionsettings

        public List<Common.AuthorisationVM> GetAuthorisationExtraList()
        {
            // Authorisation lists come from the employee service; one call has no user argument,
            // the other is filtered by userId.
            return MitarbeiterService.GetAuthorisationExtraList();
        }

        public List<Common.AuthorisationVM> GetUserAuthorisationExtra(ulong userId)
        {
            return MitarbeiterService.GetUserAuthorisationExtra(userId);
        }
        #endregion receptionsettings

        #region UserSettings

        public bool ZE_MayEditUserTimestamps(ulong userId)
        {
            return ZeitstempelService.ZE_MayEditUserTimestamps(userId);
        }

        public string GetUserSettings(ulong userID, UserSettingsEnum setting)
        {
            // This overload names the user by ID. The overload below passes only the setting, and
            // the employee service decides which user it uses.
            return MitarbeiterService.GetUserSettings(userID, setting);
        }

        public string GetUserSettings(UserSettingsEnum setting)
        {
            return MitarbeiterService.GetUserSettings(setting);
        }

        public void SetUserSettings(ulong id, string key, string value)
        {
            MitarbeiterService.SetUserSettings(id, key, value);
        }

        public void SetUserSettings(string key, string value)
        {
            MitarbeiterService.SetUserSettings(key, value);
        }

        public TimeSpan GetReineTagesarbeitszeit(DateTime tag, ulong userId)
        {
            return MitarbeiterService.GetReineTagesarbeitszeit(tag, userId);
        }


        public void DeleteKurzPausenCache()
        {
            MitarbeiterService.DeleteKurzPausenCache();
        }

        #endregion UserSettings

        #region GlobalCache

        public void CacheUpdate_Mitarbeiter(ulong userId)
        {
            // Cache refreshes go to the process-wide GlobalCache singleton, by employee, by unit
            // or for the global values.
            GlobalCache.Instance.CacheUpdate_Mitarbeiter(userId);
        }

        public void CacheUpdate_Unit(int unitId)
        {
            GlobalCache.Instance.CacheUpdate_Unit(unitId);
        }

        public void CacheUpdate_Globale()
        {
            GlobalCache.Instance.CacheUpdate_Globale();
        }

        #endregion GlobalCache

        #region KundenMitarbeiterSevice
        public List<Mitarbeiter> ErmittleKundenZugeordneteMitarbeiter(Kunde kunde)
        {
            // Assigning employees to customers and removing them are both left to the
            // customer-employee service; the bool results come back unchanged.
            return KundenMitarbeiterSevice.ErmittleKundenZugeordneteMitarbeiter(kunde);
        }

        public List<Kunde> ErmittleMitarbeiterZugeordneteKunden(Mitarbeiter mitarbeiter)
        {
            return KundenMitarbeiterSevice.ErmittleMitarbeiterZugeordneteKunden(mitarbeiter);
        }

        public List<ulong> ErmittleMitarbeiterZugeordneteKundenID(ulong mitarbeiterId)
        {
            return KundenMitarbeiterSevice.ErmittleMitarbeiterZugeordneteKundenID(mitarbeiterId);
        }

        public bool MitarbeiterKundenNichtZuordnen(Kunde kunde, List<Mitarbeiter> mitarbeiterNichtZuordnen)
        {
            return KundenMitarbeiterSevice.MitarbeiterKundenNichtZuordnen(kunde, mitarbeiterNichtZuordnen);
        }
        public bool MitarbeiterKundeZuordnen(Kunde kunde, List<Mitarbeiter> mitarbeiterZuordnen)
        {
            return KundenMitarbeiterSevice.MitarbeiterKundeZuordnen(kunde, mitarbeiterZuordnen);
        }

        #endregion KundenMitarbeiterSevice

        #region KundenProjektService

        public List<Projekt> ErmittleZugeordneteProjekte(Kunde kunde)
        {
            // Customer-project assignment uses the same pattern: list, assign and unassign calls
            // are forwarded with their lists as given.
            return KundenProjektService.ErmittleZugeordneteProjekte(kunde);
        }

        public bool ProjekteKundenZuordnen(Kunde kunde, List<Projekt> projekteZuordnen)
        {
            return KundenProjektService.ProjekteKundenZuordnen(kunde, projekteZuordnen);
        }

        public bool ProjektKundenNichtZuordnen(Kunde kunde, List<Projekt> projekteNichtZuordnen)
        {
            return KundenProjektService.ProjektKundenNichtZuordnen(kunde, projekteNichtZuordnen);
        }
        #endregion KundenProjektService

        #region KundenTypService

        public List<Artikel> ErmittleKundenZugeordneteType(Kunde kunde)
        {
            return KundenTypService.ErmittleKundenZugeordneteType(kunde);
        }

        public List<Kunde> ErmittleTypeZugeordneteKunden(Artikel artikel)
        {
            return KundenTypService.ErmittleTypeZugeordneteKunden(artikel);
        }

        public bool TypeKundenNichtZuordnen(Kunde kunde, List<Artikel> typenNichtZuordnen)
        {
            return KundenTypService.TypeKundenNichtZuordnen(kunde, typenNichtZuordnen);
        }

        public bool TypenKundeZuordnen(Kunde kunde, List<Artikel> typenZuordnen)
        {
            return KundenTypService.TypenKundeZuordnen(kunde, typenZuordnen);
        }

        #endregion KundenTypService

        #region LicService

        public bool IsZuschlagLizenzAktiviert()
        {
            // All licence queries in this region are answered by the licence service, except the
            // personnel module check further down.
            return LicService.IsZuschlagLizenzAktiviert();
        }

        public bool IsNettoZeitLizenzAktiviert()
        {
            return LicService.IsNettoZeitLizenzAktiviert();
        }

        public bool IsZeiterfassungAktiviert()
        {
            return LicService.IsZeiterfassungAktiviert();
        }

        public bool IsZEProjectsAktiviert()
        {
            return LicService.IsZEProjectsAktiviert();
        }

        public bool IsZETypesAktiviert()
        {
            return LicService.IsZETypesAktiviert();
        }

        public bool IsAnwesenheitsUebersichtAktiviert()
        {
            return LicService.IsAnwesenheitsUebersichtAktiviert();
        }

        public string GetLicensOrgName()
        {
            return LicService.GetLicensOrgName();
        }

        public string GetLicensTyp(ProduktList produkt = 0)
        {
            // With no argument, the enum value 0 is passed as the product.
            return LicService.GetLicensTyp(produkt);
        }

        public bool GetValidityAlways(ModulList modul)
        {
            // The overloads differ only in asking about a module or a product; each is forwarded
            // to the overload of the same kind.
            return LicService.GetValidityAlways(modul);
        }

        public bool GetValidityAlways(ProduktList produkt)
        {
            return LicService.GetValidityAlways(produkt);
        }

        public DateTime GetValidityLimit(ModulList modul)
        {
            return LicService.GetValidityLimit(modul);
        }

        public DateTime GetValidityLimit(ProduktList produkt)
        {
            return LicService.GetValidityLimit(produkt);
        }

        public bool IsReminderAktiviert()
        {
            return LicService.IsReminderAktiviert();
        }

        public int GetActiveUserCount(ProduktList produkt)
        {
            return LicService.GetActiveUserCount(produkt);
        }

        public int GetUsedActiveUserCount()
        {
            return LicService.GetUsedActiveUserCount();
        }


        public DateTime GetDemoValidityLimit(UM4GlobaleEinstellung DemoDate, bool isReset = false)
        {
            // The demo limit is read from the given global setting; isReset defaults to false and
            // is forwarded.
            return LicService.GetDemoValidityLimit(DemoDate, isReset);
        }

        public bool IsPersonalModulAktiviert()
        {
            return true; // Form hinzugefügt bisher global  freigeschaltet ohne Abhängigkeit von der Lizenz
        }

        public bool IsHistorischeArbeitszeitenModulAktiviert()
        {
            return LicService.IsHistorischeArbeitszeitenModulAktiviert();
        }
        #endregion LicService

        #region MitarbeiterTypService
        public bool TypenMitarbeiterZuordnen(Mitarbeiter mitarbeiter, List<Artikel> typenZuordnen)
        {
            return MitarbeiterTypService.TypenMitarbeiterZuordnen(mitarbeiter, typenZuordnen);
        }

        public bool MitarbeiterTypenNichtZuordnen(Mitarbeiter mitarbeiter, List<Artikel> typenNichtZuordnen)
        {
            return MitarbeiterTypService.MitarbeiterTypenNichtZuordnen(mitarbeiter, typenNichtZuordnen);
        }

        public int Test()
        {
            return 3;
        }

        public Common.MonatsAllWerte GetMonatsWerte(Mitarbeiter mitarbeiter, DateTime monat)
        {
            // Same month values as GetUeberstundenMonatswerte, always with surcharges turned off.
            return MonatsWerteService.GetMonatsWerte(mitarbeiter, monat, false);
        }
        #endregion MitarbeiterTypService

        #region ProjektMitarbeiterService

        public List<Mitarbeiter> ErmittleZugeordneteMitarbeiter (Projekt projekt)
        {
            // Project-employee assignments are listed, added and removed by the project-employee
            // service.
            return ProjektMitarbeiterService.ErmittleZugeordneteMitarbeiter(projekt);
        }
        
        public bool MitarbeiterProjektZuordnen(Projekt projekt, List<Mitarbeiter> mitarbeiterZuordnen)
        {
            return ProjektMitarbeiterService.MitarbeiterProjektZuordnen(projekt, mitarbeiterZuordnen);
        }
        public bool MitarbeiterProjektNichtZuordnen(Projekt projekt, List<Mitarbeiter> mitarbeiterNichtZuordnen)
        {
            return ProjektMitarbeiterService.MitarbeiterProjektNichtZuordnen(projekt, mitarbeiterNichtZuordnen);
        }

        #endregion ProjektMitarbeiterService

        #region ProjektTypService

        public List<Artikel> ErmittleProjekteZugeordneteType(Projekt projekt)
        {
            // Project-type links go to the project-type service in both directions: types of a
            // project, and projects of a type.
            return ProjektTypService.ErmittleProjekteZugeordneteType(projekt);
        }

        public List<Projekt> ErmittleTypeZugeordneteProjekte(Artikel artikel)
        {
            return ProjektTypService.ErmittleTypeZugeordneteProjekte(artikel);
        }

        public bool TypeProjekteNichtZuordnen(Projekt projekt, List<Artikel> typenNichtZuordnen)
        {
            return ProjektTypService.TypeProjekteNichtZuordnen(projekt, typenNichtZuordnen);
        }

        public bool TypenProjektZuordnen(Projekt projekt, List<Artikel> typenZuordnen)
        {
            return ProjektTypService.TypenProjektZuordnen(projekt, typenZuordnen);
        }

        #endregion ProjektTypService
    }

}
