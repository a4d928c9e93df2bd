/*
 * Serves employee questions for the time-tracking logic: permission checks for the logged-in user,
 * department lookups, per-employee settings, and the daily evaluation behind monthly reports. Most
 * settings getters read through GetMitarbeiterEinstellungen, which loads an employee's settings
 * once, reconciles them with the global settings and keeps them in GlobalCache. ErmittleTagesdaten
 * does the main work, one call per day in date order. It turns stamps into bookings, derives
 * target and credited time, deducts automatic pauses and splits bookings into surcharge pieces,
 * while ref parameters carry the previous day's stamps and the running week and month totals.
 * GetSollArbeitszeit derives one day's target time on its own for callers that need only that
 * value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils;
using EvroLor.UserManagement;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Logic.Service
{
	/// <summary>
	/// Holds only static members; its state lives in GlobalCache, the user-management singletons
	/// and the database layer, so results follow whatever those caches hold at the moment of the
	/// call.
	/// </summary>
	public class MitarbeiterService
	{
        /// <summary>
        /// Returns true for any positive organisational level of the logged-in user, so both levels
        /// that LoggedUserCanViewOrEditUsers tells apart, 1 and 2, count here; a level of 0 or
        /// below gives false.
        /// </summary>
        public static bool IstMitarbeiterAbteilungsleiter()
        {
            return SingletonBusinessFacade.Instance.UM4Manager.LoggedUser.OrgUnitLevel > 0;
        }

		/// <summary>
		/// Grants view or edit access to other users' bookings in three independent ways: level 2
		/// in some unit while leaders may view or edit, level 1 in some unit while assistants may
		/// view or edit, or holding either of the two booking rights in the cached user
		/// authorisation list. Roles are collected over all units of the logged-in user, so one
		/// matching unit is enough, and an empty unit list leaves both role flags false.
		/// </summary>
		public static bool LoggedUserCanViewOrEditUsers()
		{
			OrganisationalUnitList organisationalUnitListLoggedUsers=SingletonBusinessFacade.Instance.UM4Manager.GetOrganisationalUnitListOfUser(SingletonBusinessFacade.Instance.UM4Manager.LoggedUser);
			bool isLeader=false;
			bool isAssistent=false;

			foreach (AbsenceOrganisationalUnit absenceOrganisationalUnit in organisationalUnitListLoggedUsers)
			{
				// Levels other than 1 and 2 are ignored; a user in several units can end up both
				// assistant and leader, and each role is then tested against its own global
				// switches below.
				switch (absenceOrganisationalUnit.OrgUnitLevelOfLoggedUser)
				{
					case 1:
						isAssistent = true;
						break;
					case 2:
						isLeader = true;
						break;
					default:
						break;
				}
			}

			bool leaderBerechtigt=isLeader && (GlobalCache.Instance.GlobaleEinstellungen.LeaderCanZEEntryView || GlobalCache.Instance.GlobaleEinstellungen.LeaderCanZEEntryEdit);
			bool assBerechtigt=isAssistent && (GlobalCache.Instance.GlobaleEinstellungen.AsistentCanZEEntryView || GlobalCache.Instance.GlobaleEinstellungen.AsistentCanZEEntryEdit);
			// This check ignores the role flags, so a user with neither role still passes when
			// either rights ID is present; an empty authorisation list adds false.
			bool userRightAssigned=GlobalCache.Instance.ZEUserAuthorisation.Any(a=>a.ID=="ZE_BOOKING_VIEW_OF_VISIBLE_USERS") || GlobalCache.Instance.ZEUserAuthorisation.Any(a=>a.ID=="ZE_BOOKING_EDIT_OF_VISIBLE_USERS");
			return leaderBerechtigt || assBerechtigt || userRightAssigned;
		}

        /// <summary>
        /// Runs the database search and then attaches freshly determined settings to every hit. The
        /// settings come straight from EinstellungenService, not from GetMitarbeiterEinstellungen,
        /// so they bypass the employee settings cache and its clamping against the global settings.
        /// An empty result list is returned unchanged.
        /// </summary>
        public static List<Zeiterfassung.Data.Mitarbeiter> SucheMitarbeiter(MitarbeiterSuche suchkriterien)
        {
            List<Zeiterfassung.Data.Mitarbeiter> mitarbeiter = MitarbeiterDB.SucheMitarbeiter(suchkriterien);
            foreach (Data.Mitarbeiter m in mitarbeiter)
            {
                // The cast expects the service to return a MitarbeiterEinstellungen for the
                // employee context; any other runtime type makes it throw InvalidCastException.
                MitarbeiterEinstellungen tmp = (MitarbeiterEinstellungen)EinstellungenService.ErmittleEinstellungen(m.ID, KontextTyp.Mitarbeiter, true, false, null, null);
                m.Einstellungen = tmp;
            }
            return mitarbeiter;
        }
        
        
        /// <summary>
        /// Scans every department in the cached department list and returns those whose member list
        /// contains the given ID. On the first call with an empty cache the full list is loaded and
        /// stored in GlobalCache, later calls reuse it. A department is added once per matching
        /// member entry, so an ID listed twice in one department yields that department twice; an
        /// unknown ID yields an empty list.
        /// </summary>
        public static List<Zeiterfassung.Data.Abteilung> GetAbteilungenDesMitarbeiters(ulong kontextId)
        {
            List<Zeiterfassung.Data.Abteilung> result = new List<Zeiterfassung.Data.Abteilung>();

            List<Abteilung> alleAbteilungen;
            // Only null triggers a load; an empty but non-null cached list is used as it is, and
            // then no department can match.
            if (GlobalCache.Instance.AlleAbteilungen != null)
            {
                alleAbteilungen = GlobalCache.Instance.AlleAbteilungen;
            }
            else
            {
                alleAbteilungen = AbteilungService.ErmittleAlleAbteilungen();
                GlobalCache.Instance.AlleAbteilungen = alleAbteilungen;
            }

            foreach (Abteilung abteilung in alleAbteilungen)
            {
                foreach (Mitarbeiter mitarbeiter in abteilung.Mitarbeiter)
                {
                    // Membership is decided by ID equality only, not by object identity, so copies
                    // of the same employee match as well.
                    if (mitarbeiter.ID == kontextId)
                    {

                        result.Add(abteilung);
                    }
                }
            }
            return result;
        }
        
        /// <summary>
        /// Returns true when the ID is zero, when the employee's own tracking is switched off, or
        /// when the cached global zeAktiv flag is off; only an employee with active tracking under
        /// an active global flag gives false. For ID zero no settings are loaded at all.
        /// </summary>
        public static bool IsOverTime(ulong mitarbeiterId)
        {
            bool result = false;

            if (mitarbeiterId == 0)
            {
                return true;
            }

            MitarbeiterEinstellungen mitarbeiterEinstellungen = GetMitarbeiterEinstellungen(mitarbeiterId);
            if (!mitarbeiterEinstellungen.ZeiterfassungAktiv || !GlobalCache.Instance.zeAktiv)
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Cache-backed settings lookup used by the flag and value getters of this class. On a miss
        /// the settings are loaded, adjusted to the global settings and stored under the employee
        /// ID; on a hit the cached object is returned as it is, so the global adjustment runs once
        /// per cache entry and later changes to the global settings do not reach it.
        /// </summary>
        public static MitarbeiterEinstellungen GetMitarbeiterEinstellungen(ulong mitarbeiterId, bool CacheErneuern = false)
        {
            MitarbeiterEinstellungen result;
            // A hit returns the cached object itself, so a caller that changes it changes what
            // every later getter sees.
            if (!GlobalCache.Instance.EinstellungenDesMitarbeiters.TryGetValue(mitarbeiterId, out result))
            {
                result = EinstellungenService.ErmittleMitarbeiterEinstellungen(mitarbeiterId);

                //wenn die Mitarbeitereinstellungen hier TRUE sind, dann aber GLOBALEEINSTELLUNGEN FALSE -> MITARBEITEREINSTELLUNGEN AUF FALSE setzen
                GlobaleEinstellungen globaleEinstellungen = EinstellungenService.ErmittleGlobaleEinstellungen();
                // The employee flag survives only when the global flag is also on, so switching
                // tracking off globally overrides the employee setting.
                if (result.ZeiterfassungAktiv && !globaleEinstellungen.ZeiterfassungAktiv)
                {
                    result.ZeiterfassungAktiv = false;
                }

                // Clamps the employee start to the global start when both exist and tracking is
                // on: employee start on day 10 and global start on day 20 gives day 20, while an
                // employee start after the global one is kept.
                if (result.ZeiterfassungAktiv)
                {
                    if (result.ZeiterfassungAktivSeit.HasValue && globaleEinstellungen.ZeiterfassungAktiv)
                    {
                        if (globaleEinstellungen.ZeiterfassungAktivSeit.HasValue)
                        {
                            if(result.ZeiterfassungAktivSeit.Value < globaleEinstellungen.ZeiterfassungAktivSeit.Value)
                            {
                                result.ZeiterfassungAktivSeit = globaleEinstellungen.ZeiterfassungAktivSeit;
                            }
                        }
                    }
                }

                // Dictionary.Add throws when the key already exists; the empty catch discards that
                // and any other exception, so the freshly computed settings are still returned
                // while the cache keeps the entry it already had.
                try
                {
                    GlobalCache.Instance.EinstellungenDesMitarbeiters.Add(mitarbeiterId, result);
                }
                catch { }
            }

            return result;
        }
        
        /// <summary>
        /// Builds settings without the cache and without the global adjustment of
        /// GetMitarbeiterEinstellungen; the two nullable switches go to EinstellungenService
        /// unchanged.
        /// </summary>
        public static MitarbeiterEinstellungen ErmittleMitarbeiterEinstellungenForTemp(ulong mitarbeiterId, bool? SwitchAlgemeinEinstellungen, bool? SwitchUberstundenEinstellungen)
        {
            return (MitarbeiterEinstellungen)EinstellungenService.ErmittleEinstellungen(mitarbeiterId, KontextTyp.Mitarbeiter, false, true, SwitchAlgemeinEinstellungen, SwitchUberstundenEinstellungen);
        }

        /// <summary>
        /// Reads the overtime account maximum from the cached settings; a null value is passed on
        /// to the caller.
        /// </summary>
        public static double? GetUeberstundenKontoMaxDesMitarbeiters(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.UeberstundenkontoMax;
        }

        /// <summary>
        /// Reads the payout flag from the cached settings, so a changed stored value shows only
        /// once the cache entry is replaced.
        /// </summary>
        public static bool GetUeberstundenAuszahlenDesMitarbeiters(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.UeberstundenAuszahlen;
        }

        /// <summary>
        /// Converts the cached double expiry value to decimal; Convert.ToDecimal rounds to at most
        /// 15 significant digits and throws OverflowException for NaN, infinity or values outside
        /// the decimal range.
        /// </summary>
        public static decimal GetUeberstundenVerfallDesMitarbeiters(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            double ueStVerfall = me.UeberstundenVerfall;

            decimal result = default(decimal);
            result = Convert.ToDecimal(ueStVerfall);

            return result;
        }

        /// <summary>
        /// Monthly overtime maximum from the cached settings; null is passed through unchanged.
        /// </summary>
        public static double? GetUeberstundenMaxDesMitarbeiters(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.UeberstundenMonatMax;
        }

        /// <summary>
        /// Reads from the cached settings whether negative differences are offset against the
        /// balance.
        /// </summary>
        public static bool IsMinusDifferenzAnrechnenFuerMitarbeiters(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.MinusstundenVerrechnen;
        }

        /// <summary>
        /// A call with only an ID, such as GetUser(id), binds to this overload, because C# prefers
        /// the candidate that needs no default values; it asks the user-management singleton with a
        /// fixed set of flags instead of the database layer.
        /// </summary>
        public static AbsenceUser GetUser(ulong mitarbeiterId)
        {
            return SingletoneUM4.Instance.am.GetUser(mitarbeiterId, false, true, false, false, false, 1);
        }

        /// <summary>
        /// Database-backed user lookup; it is chosen only when at least one optional flag is passed
        /// explicitly, since a call with just the ID binds to the overload above.
        /// </summary>
        public static AbsenceUser GetUser(ulong userId, bool getExclusion = false, bool getRegion = false, bool getDeputy = false, bool getNTSID = false)
        {
            return MitarbeiterDB.GetUser(userId, getExclusion, getRegion, getDeputy, getNTSID);
        }

        /// <summary>
        /// Sets the passed employee's context ID to its own ID before the query, so the caller's
        /// object is changed by the call. Callers here read a null Worktime as no day-specific
        /// worktime and then fall back to the historic definition or the weekday value.
        /// </summary>
        public static WorktimeInfo GetWorkTimeOnDay(DateTime tagesdatum, Mitarbeiter mitarbeiter)
        {
            mitarbeiter.KtxId = mitarbeiter.ID;
            return MitarbeiterDB.GetWorktime(tagesdatum, mitarbeiter);
        }

        /// <summary>
        /// Computes one day's target time on its own. The minutes come from the day-specific
        /// worktime if present, else from the historic definition or the user's weekday value. They
        /// are zeroed before the global tracking start, scaled by the day's smallest holiday factor
        /// and, without a holiday, multiplied by the work-day length of a completed day-absence
        /// entry. Minutes become whole seconds: 480 minutes on a half holiday with factor 0.5 give
        /// 240 minutes, 14400 seconds, four hours.
        /// </summary>
        public static TimeSpan GetSollArbeitszeit(DateTime tag, ulong mitarbeiterId)
        {
            TimeSpan result = new TimeSpan();

            // Strips the time of day so the value compares exactly with holiday dates and is a
            // valid single-day range for the calendar query.
            DateTime referenzTagAnfang = new DateTime(tag.Year, tag.Month, tag.Day, 0, 0, 0, 0);

            AbsenceUser um4ma = SingletoneUM4.Instance.am.GetUser(mitarbeiterId, false, true, false, false, false, 1);

            bool zeAktiv = GlobalService.IsZeiterfassungAktiviert();
            DateTimeOffset? zeAktivSeitTemp = GlobalService.GetZeiterfassungAktivSeit();
            // Without a global start date the cut-off stays at the current moment, so while
            // tracking is active every earlier day gets zero target time.
            DateTimeOffset zeAktivSeit = DateTimeOffset.Now;
            if (zeAktivSeitTemp.HasValue)
            {
                // Keeps only the date part of the global start with its original offset, which
                // moves the cut-off to midnight of that day.
                zeAktivSeit = new DateTimeOffset(zeAktivSeitTemp.Value.Year, zeAktivSeitTemp.Value.Month, zeAktivSeitTemp.Value.Day, 0, 0, 0, zeAktivSeitTemp.Value.Offset);
            }

            // The user's holiday list is loaded first; depending on the shifts below it may be
            // replaced by an empty list before the holiday factor is read from it.
            List<CalendarDate> um4maFeiertage = SingletoneUM4.Instance.am.GetHolidayListOfUser(um4ma);

            //Feiertagzeit herausfinden (keine Abwesenheit aber freier Tag ziehen sonst Arbeitszeit ab)

            Mitarbeiter ma = new Mitarbeiter();
            // A temporary employee object gets only the user's ID, context and the two worktime
            // flags; GetWorkTimeOnDay sets its context ID once more.
            ma.ID = um4ma.ID;
            ma.KtxId = um4ma.ID;
            ma.IstHistorischeArbeitszeitAktiv = um4ma.IstHistorischeArbeitszeitAktiv;
            ma.IstMaxArbeitsZeitAktiv = um4ma.IstMaxArbeitsZeitAktiv;
            ma.KtxTyp = KontextTyp.Mitarbeiter;

            WorktimeInfo workTimeInfo = GetWorkTimeOnDay(tag, ma);

            decimal wt;
            decimal? wtSoll = workTimeInfo.Worktime;
            // With a day-specific worktime, holidays reduce the target only for exactly one shift
            // whose holiday-priority flag is set; with several shifts the holiday list is always
            // emptied, and zero shifts leave it untouched.
            if (wtSoll != null)
            {
                wt = wtSoll.Value;
                if (workTimeInfo.Schichten.Count == 1)
                {
                    if (!workTimeInfo.Schichten[0].VorrangFeiertage)
                    {
                        um4maFeiertage = new List<CalendarDate>();
                    }
                }
                else if (workTimeInfo.Schichten.Count > 1)
                {
                    um4maFeiertage = new List<CalendarDate>();
                }
            }
            else
            {
                // Without a day-specific worktime the minutes come from the definition valid on
                // that day when historic worktime is active, otherwise from the user's fixed value
                // for the weekday.
                if (ma.IstHistorischeArbeitszeitAktiv)
                {
                    ArbeitszeitDefinition azdef = ArbeitstagService.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(um4ma.ID, tag);
                    wt = azdef.BerechnetTimeInMinuten();
                }
                else
                {
                    wt = (decimal)um4ma.WorkTimeOnDay(tag.DayOfWeek);
                }
            }

            // Compares the clock ticks of the midnight day value with the cut-off, ignoring its
            // offset; days before it get zero minutes only while global tracking is active.
            if (zeAktiv && tag.Ticks < zeAktivSeit.Ticks)
            {
                wt = 0;
            }

            // Takes the smallest VacationSubtractionValue among holidays falling on this day, or 1
            // when none does. A holiday stored as 0 removes the target, one stored as 0.5 halves
            // it, and when two holidays coincide the lower factor wins.
            decimal halberFeiertagsVorrangFaktor = um4maFeiertage
                .Where(ftag => ftag.GetHolidayValue(referenzTagAnfang.Year) == referenzTagAnfang)
                .Select(ftag => ftag.VacationSubtractionValue)
                .DefaultIfEmpty(1)
                .Min();

            Decimal wtSollWertMinuten = wt * halberFeiertagsVorrangFaktor;

            // The absence multiplier is looked up only when no holiday reduced the target, so both
            // never apply together. Find takes the first completed entry of class
            // ZE_MOD_ABSENCE_DAYS, and its TotalLengthInWorkDays multiplies the minutes: a value
            // of 0.5 turns 480 into 240.
            if (halberFeiertagsVorrangFaktor == 1)
            {
                CalendarEntryList calendarEntryList = SingletoneUM4.Instance.am.GetCalendarEntriesOfUsers(new List<AbsenceUser>() { um4ma }, referenzTagAnfang, referenzTagAnfang, true, true, true, false, false);

                CalendarEntry calendarEntry = calendarEntryList.Find(e => e.Type.CalClass.Equals("ZE_MOD_ABSENCE_DAYS") && e.IsCompleted);
                if (calendarEntry != null)
                {
                    wtSollWertMinuten = wtSollWertMinuten * calendarEntry.TotalLengthInWorkDays;
                }
            }
            // Minutes times 60 are floored to whole seconds, so fractions of a second are dropped:
            // 7.51 minutes give 450.6, stored as 450 seconds.
            int days = (int)Math.Floor(wtSollWertMinuten * 60);
            result = new TimeSpan(0, 0, days);
            return result;
        }

        /// <summary>
        /// Treats a day as shift-based exactly when the worktime query returns a non-null Worktime;
        /// each call repeats the query and, as a side effect, sets the passed employee's context
        /// ID.
        /// </summary>
        public static bool IstSchichtbetriebAmTag(DateTime tagesdatum, Mitarbeiter mitarbeiter)
        {
            bool result = false;

            if (GetWorkTimeOnDay(tagesdatum, mitarbeiter).Worktime != null)
            {
                result = true;
            }

            return result;
        }

        /// <summary>
        /// Evaluates one day for one employee and folds it into running totals. Calls must go day
        /// by day in ascending order: lastTagStempel carries the previous day's stamps into the
        /// next call, the weekly sums restart on the culture's first weekday and are published on
        /// its last, and the remaining ref values are accumulated across calls. Month and week sums
        /// take a day only before gesternLetzterZeitpunkt unless isBericht is set. Steps: stamps to
        /// bookings, target time, holiday and absence credit, pause deduction, surcharge split.
        /// </summary>
        public static AuswertungMonatsberichtTagDto ErmittleTagesdaten(Mitarbeiter mitarbeiter, AbsenceUser um4ma, DateTime tag, ref List<ZeiterfassungZeitstempel> lastTagStempel, ref TimeSpan wochenarbeitszeit, ref TimeSpan sollWochenarbeitszeit, ref double Feiertage, ref double AutomPausenzeit, ref TimeSpan sollMonatsarbeitszeit, ref TimeSpan monatsarbeitszeit, ref TimeSpan monatsPauseZeit, ref ZuschlagWerte zuschlagWerte, bool isZuschlagNeed, TimeSpan ruestzeit, List<CalendarDate> um4maFeiertage, MitarbeiterEinstellungen me, DateTime gesternLetzterZeitpunkt, CalendarEntrysTagesDaten calendarEntrysTagesDaten, bool isBericht = false)
        {
            AuswertungMonatsberichtTagDto result;

            //vorberechnetes Datum holen (Zeit 0 Uhr) ohne DB Zugriff---
            DateTime referenzTagAnfang = new DateTime(tag.Year, tag.Month, tag.Day, 0, 0, 0, 0);

            // Global settings are fetched once per call for PredefinedAbsence and the global start
            // date, while the pause and surcharge switches further down are read from
            // GlobalCache.Instance.GlobaleEinstellungen.
            GlobaleEinstellungen ue = EinstellungenService.ErmittleGlobaleEinstellungen();//Globale Einstellungen

            // The pause deduction below takes the employee's first unit; an employee read from the
            // user list carries no units yet, so they are looked up as getPausendauer does.
            if (mitarbeiter.Abteilungen == null)
                mitarbeiter.Abteilungen = GetAbteilungenDesMitarbeiters(mitarbeiter.ID);

            // The DTO starts from the calendar entries of this single day; later steps add
            // bookings, times and holiday details to it.
            result = new AuswertungMonatsberichtTagDto(calendarEntrysTagesDaten.GetEinTag(referenzTagAnfang));

            result.IsSickDay = result.istKrankheitTag;
            // A sick day is never also flagged as vacation; vacation needs an absence entry of
            // class LEAVESUB_ABSENCE on the same day.
            if (!result.IsSickDay)
            {
                result.IsVacationDay = result.CalendarEntrysDaten.GetForEinTag(referenzTagAnfang).Any(c => c.Type.IsAbsence && c.Type.CalClass == "LEAVESUB_ABSENCE");
            }
            // holt alle Tagesstempel für den Tag und den vorabend
            bool timestampsFromPeriodOrDB = false;

            // The caller passes null on the first day of a run, and only then are the previous
            // day's stamps loaded, so today's query always receives them as context.
            if (lastTagStempel == null)
            {
                lastTagStempel = ArbeitstagService.GetDayZeitstempelsFromPeriodOrFromDB(referenzTagAnfang.AddDays(-1), ref timestampsFromPeriodOrDB, new List<ZeiterfassungZeitstempel>(), mitarbeiter.ID, GlobalCache.Instance.TempZeitstempelCache, true);
            }
            // The flag is reset because the first query may have set it, and today's query must
            // start from false.
            timestampsFromPeriodOrDB = false;
            List<ZeiterfassungZeitstempel> tagStempel = ArbeitstagService.GetDayZeitstempelsFromPeriodOrFromDB(referenzTagAnfang, ref timestampsFromPeriodOrDB, lastTagStempel, mitarbeiter.ID, GlobalCache.Instance.TempZeitstempelCache, true);
            // The list is refilled in place rather than replaced, so the caller's reference holds
            // today's stamps when the next day is evaluated.
            lastTagStempel.Clear();
            lastTagStempel.AddRange(tagStempel);

            // Prüfung anhand der KW
            if (DateTimeUtil.GetFirstDayOfWeek(referenzTagAnfang, CultureInfo.CurrentCulture) == referenzTagAnfang)
            {
                // On the culture's first weekday the weekly actual and target sums restart from
                // zero before this day is added, so a Monday-first culture opens each week on
                // Monday.
                wochenarbeitszeit = new TimeSpan();
                sollWochenarbeitszeit = new TimeSpan();
            }

            result.Ruestzeit = ruestzeit;

            //erstellt die Zeitbuchungen aus den Zeitstempel-------
            ZeitstempelService.ErmittleZeitbuchungenAusZeitstempeln(ref result.zeitbuchungen,
                                                                            tagStempel,
                                                                            mitarbeiter.ID);

            // Zeitbuchungen auf Reihenfolge prüfen
            List<Zeitbuchung> zeitbuchungenSorted = result.zeitbuchungen.OrderBy(z => z.von).ToList();
            // Bookings are kept ordered by start, because the gap search below compares each
            // booking's end with the next one's start.
            result.zeitbuchungen = zeitbuchungenSorted;
            result.tagesdatum = referenzTagAnfang;
            bool scihtbetrieb = IstSchichtbetriebAmTag(result.tagesdatum, mitarbeiter);
            List<Schicht> zeitOfSchicht = new List<Schicht>();
            // Holiday details are copied to the DTO always on non-shift days, but on shift days
            // only when the first shift has holiday priority, so such shift days do not show as
            // holidays.
            if (scihtbetrieb)
            {
                // The worktime is queried again just to obtain the shift list; the null test
                // before it used the same query.
                WorktimeInfo workTimeInfo = Database.MitarbeiterDB.GetWorktime(result.tagesdatum, mitarbeiter);
                zeitOfSchicht = workTimeInfo.Schichten;
                if (zeitOfSchicht.Count > 0 && zeitOfSchicht[0].VorrangFeiertage)
                {
                    BehandleAnwesDetailsWegenFeiertag(ref result, um4maFeiertage, referenzTagAnfang);
                }
            }
            else
            {
                BehandleAnwesDetailsWegenFeiertag(ref result, um4maFeiertage, referenzTagAnfang);
            }

            //nur, wenn man nicht krank ist, muss das Tagessoll ermittelt werden
            decimal wt = 0;
            decimal sollArbeitszeitTagInMinuten = 0;
            // Target minutes are determined unless the day is sick; with PredefinedAbsence they
            // are determined even then, because wt feeds the predefined target below while
            // sollArbeitszeitTagInMinuten stays zero for a sick day.
            if (!result.istKrankheitTag || ue.PredefinedAbsence)
            {
                //gibt es für den Tag eine Sonderarbeitszeit-> pro Tag konfigurierbare Arbeitsstunden
                decimal? wtSoll = GetWorkTimeOnDay(result.tagesdatum, mitarbeiter).Worktime;
                if (wtSoll != null)
                {
                    wt = wtSoll.Value;
                    // A positive day worktime is dropped on Sundays when the first shift has
                    // Sunday priority, so such a Sunday plans no time.
                    if (wt > 0 && referenzTagAnfang.DayOfWeek == DayOfWeek.Sunday && zeitOfSchicht.Count > 0 && zeitOfSchicht[0].VorrangSonntag)
                    {
                        wt = 0;

                    }
                    // On a sick day wt keeps its value for the predefined target, while the
                    // planned minutes are zero.
                    if (result.istKrankheitTag)
                    {
                        sollArbeitszeitTagInMinuten = 0;
                    }
                    else
                    {
                        sollArbeitszeitTagInMinuten = wt;
                    }
                }
                else
                {
                    // Same fallback as in GetSollArbeitszeit, but here the historic flag is asked
                    // from the user-management singleton rather than taken from the employee
                    // object.
                    if (SingletoneUM4.Instance.am.IstHistorischeArbeitszeitAktiv(mitarbeiter.ID))
                    {
                        ArbeitszeitDefinition azdef = ArbeitstagService.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(um4ma.ID, result.tagesdatum);
                        wt = azdef.BerechnetTimeInMinuten();
                    }
                    else
                    {
                        wt = (decimal)um4ma.WorkTimeOnDay(result.tagesdatum.DayOfWeek);
                    }
                    if (result.istKrankheitTag)
                    {
                        sollArbeitszeitTagInMinuten = 0;
                    }
                    else
                    {
                        sollArbeitszeitTagInMinuten = wt;
                    }
                }
            }
            //Bei tagStandByDaySum Standby-Abwesenheit Tage (ganz oder halb) als beantragte Tage 0,25 bis 1 hinzufügen.
            BerechneStandByDaySum(result, mitarbeiter, um4ma);

            // With PredefinedAbsence the target comes straight from wt as whole seconds and
            // holidays are credited as worked time: 480 minutes give an eight-hour target, a half
            // holiday sets target and credited time to four hours by integer division of the
            // seconds, a full holiday credits the whole target.
            if (ue.PredefinedAbsence)
            {
                int days = (int)Math.Floor(wt * 60);

                result.SollTagesarbeitszeit = new TimeSpan(0, 0, days);

                if (result.istHalbFeiertag)
                {
                    var sollArbeitszeit = new TimeSpan(0, 0, days / 2);
                    result.SollTagesarbeitszeit = sollArbeitszeit;
                    result.Tagesarbeitszeit = sollArbeitszeit;
                }
                else if (result.IsFeiertag)
                {
                    result.Tagesarbeitszeit = result.SollTagesarbeitszeit;
                }
            }
            // A day counts as having no planned time only when its target minutes are zero and it
            // is not a holiday, so a sick day that is not a holiday also counts.
            result.keineArbeitszeitGeplant = (sollArbeitszeitTagInMinuten == 0) && !result.IsFeiertag;

            // The entry day falls back from the employee's entry date, to the employee's tracking
            // start when tracking is active, to the global tracking start, and finally to the
            // current moment.
            DateTime eintrittstag = DateTime.Now;

            if (mitarbeiter.EntryDate != null)
            {
                eintrittstag = (DateTime)mitarbeiter.EntryDate;
            }
            else if (me.ZeiterfassungAktiv && me.ZeiterfassungAktivSeit != null)
            {
                eintrittstag = me.ZeiterfassungAktivSeit.Value.Date;
            }
            else if (ue.ZeiterfassungAktivSeit != null)
            {
                eintrittstag = ue.ZeiterfassungAktivSeit.Value.Date;
            }

            //diese Klausel prüft, ob das Datum für den Start der Zeiterfassung oder das Eintrittsdatum des Mitarbeiters nach dem Tag liegt
            //falls ja, hat der Mitarbeiter bisher virtuell nichts gearbeitet, also hat sollArbeitszeitTag für diese Tage = 0
            if (me.ZeiterfassungAktiv)
            {
                if (me.ZeiterfassungAktivSeit != null)
                {
                    // Before the employee's tracking start or the entry day the minutes become
                    // zero, and only when the employee has active tracking with a start date. wt
                    // is read again only by MultiplikationsfaktorFeiertage below, so the
                    // PredefinedAbsence target set above keeps its earlier value.
                    if (result.tagesdatum.Ticks < me.ZeiterfassungAktivSeit.Value.Ticks || result.tagesdatum.Ticks < eintrittstag.Ticks)
                    {
                        wt = 0;
                    }
                }
            }

            // The three branches differ only in the holiday-priority flag handed on: the first
            // shift's flag when shifts exist, otherwise true. Without PredefinedAbsence the
            // helper's result becomes the target. With it, the result changes the credited time
            // only on absence days: a half holiday adds it while it is below the target, other
            // absences replace the credited time with it.
            if (scihtbetrieb)
            {
                if (zeitOfSchicht.Count > 0)
                {
                    TimeSpan sollArbeitszeitTag = ArbeitszeitUtil.MultiplikationsfaktorFeiertage(zeitOfSchicht[0].VorrangFeiertage, um4maFeiertage, wt, referenzTagAnfang, calendarEntrysTagesDaten.AnwEintraege(referenzTagAnfang), calendarEntrysTagesDaten.AbwEintraege(referenzTagAnfang), ue.PredefinedAbsence);
                    if (!ue.PredefinedAbsence)
                    {
                        result.SollTagesarbeitszeit = sollArbeitszeitTag;

                    }
                    else
                    {
                        if (result.abwesenheit)
                        {
                            if (result.istHalbFeiertag)
                            {
                                // With a four-hour target already credited and a three-hour helper
                                // value the credited time goes from four to seven hours; a helper
                                // value of four hours or more leaves it unchanged.
                                if (!(sollArbeitszeitTag >= result.SollTagesarbeitszeit))
                                {
                                    result.Tagesarbeitszeit += sollArbeitszeitTag;
                                }
                            }
                            else
                            {
                                result.Tagesarbeitszeit = sollArbeitszeitTag;
                            }
                        }
                    }

                }
                else
                {
                    // Shift mode with an empty shift list behaves like a non-shift day and always
                    // honours holidays.
                    TimeSpan sollArbeitszeitTag = ArbeitszeitUtil.MultiplikationsfaktorFeiertage(true, um4maFeiertage, wt, referenzTagAnfang, calendarEntrysTagesDaten.AnwEintraege(referenzTagAnfang), calendarEntrysTagesDaten.AbwEintraege(referenzTagAnfang), ue.PredefinedAbsence);
                    if (!ue.PredefinedAbsence)
                    {
                        result.SollTagesarbeitszeit = sollArbeitszeitTag;

                    }
                    else
                    {
                        if (result.abwesenheit)
                        {
                            if (result.istHalbFeiertag)
                            {
                                if (!(sollArbeitszeitTag >= result.SollTagesarbeitszeit))
                                {
                                    result.Tagesarbeitszeit += sollArbeitszeitTag;
                                }
                            }
                            else
                            {
                                result.Tagesarbeitszeit = sollArbeitszeitTag;
                            }
                        }
                    }
                }
            }
            else
            {

                // Non-shift days always pass true, matching the holiday handling chosen for them
                // above.
                TimeSpan sollArbeitszeitTag = ArbeitszeitUtil.MultiplikationsfaktorFeiertage(true, um4maFeiertage, wt, referenzTagAnfang, calendarEntrysTagesDaten.AnwEintraege(referenzTagAnfang), calendarEntrysTagesDaten.AbwEintraege(referenzTagAnfang), ue.PredefinedAbsence);
                if (!ue.PredefinedAbsence)
                {
                    result.SollTagesarbeitszeit = sollArbeitszeitTag;

                }
                else
                {
                    if (result.abwesenheit)
                    {
                        if (result.istHalbFeiertag)
                        {
                            if (!(sollArbeitszeitTag >= result.SollTagesarbeitszeit))
                            {
                                result.Tagesarbeitszeit += sollArbeitszeitTag;
                            }
                        }
                        else
                        {
                            result.Tagesarbeitszeit = sollArbeitszeitTag;
                        }
                    }
                }
            }

            if (ue.PredefinedAbsence)
            {
                // Only day-absence entries of class ZE_MOD_ABSENCE_DAYS are handled. Each gets its
                // overtime minutes on the entry itself: half the target for MORNING or AFTERNOON,
                // the full target otherwise, or the entry's own length when it is custom. Outside
                // half holidays the credited time then moves into the target and the credited time
                // is cleared.
                foreach (CalendarEntry eintrag in calendarEntrysTagesDaten.AbwEintraege(referenzTagAnfang))
                {
                    if (eintrag.Type.CalClass == "ZE_MOD_ABSENCE_DAYS")
                    {
                        if (!eintrag.IstOverTimeCustom)
                        {
                            // The int cast truncates to whole minutes: a MORNING entry with an
                            // eight-hour target gets 240, a full-day entry with 7.5 hours gets
                            // 450.
                            eintrag.OverTime = (int)(((eintrag.EntryDayTime.ID == "MORNING" || eintrag.EntryDayTime.ID == "AFTERNOON") ? 0.5 : 1) * (result.SollTagesarbeitszeit).TotalMinutes);
                        }
                        else
                        {
                            TimeSpan entrylength = eintrag.EntryEnd - eintrag.EntryStart;
                            eintrag.OverTime = (int)entrylength.TotalMinutes;
                        }
                        if (!result.istHalbFeiertag)
                        {
                            result.SollTagesarbeitszeit = result.Tagesarbeitszeit;
                            result.Tagesarbeitszeit = TimeSpan.Zero;
                        }
                    }
                }
            }
            //nehme die sortierten Buchungen um dann die Pausen in die Arbeitszeit abzuziehen
            if (!result.istKrankheitTag)
            {

                // More than one booking is needed to look for a gap. The first gap of more than
                // eleven hours between one booking's end and the next one's start splits the list
                // into an earlier and a later block, and each block gets its own automatic pause
                // deduction.
                if (result.zeitbuchungen.Count > 1)
                {
                    Int32 buchungsende = 0;
                    bool buchungsendeExists = false;
                    for (Int32 i = 0; i < result.zeitbuchungen.Count - 1; i++)
                    {
                        // A booking ending at 22:00 followed by one starting 11.5 hours later
                        // splits at the second booking; a gap of exactly eleven hours does not
                        // split.
                        if (result.zeitbuchungen[i + 1].von - result.zeitbuchungen[i].bis > new TimeSpan(11, 0, 0))
                        {
                            buchungsende = i + 1;
                            buchungsendeExists = true;
                            break;
                        }
                    }

                    if (buchungsendeExists)
                    {
                        //für die letzte Buchung des Tages wird der Auto-Pausenabzug auf Pausenketten ermittelt
                        TimeSpan kurzPausen = GlobalCache.Instance.kurzPausen.GetKurzPausen(referenzTagAnfang);
                        PausenabzugDefinition pausenabzugDefAttag1 = null;
                        TimeSpan reinePausenzeit = new TimeSpan(0);
                        TimeSpan reinePausenzeitKurz = new TimeSpan(0);
                        bool auszahlung = false;

                        DateTimeOffset AnfangRuestzeitTag = new DateTimeOffset();
                        TimeSpan dayWorktime2 = new TimeSpan(0);

                        bool TagWirdMitRuestzeitKorrigiert = false;
                        // First block: sums pauses and work, keeps the AutoWorktime flag of the
                        // last work booking in the block, and anchors the block at the first work
                        // booking's start minus Ruestzeit.
                        for (int i = 0; i < buchungsende; i++)
                        {
                            if (result.zeitbuchungen[i].IsPause)
                            {
                                if (result.zeitbuchungen[i].dauer > kurzPausen)
                                {
                                    reinePausenzeitKurz += result.zeitbuchungen[i].dauer;
                                }
                                reinePausenzeit += result.zeitbuchungen[i].dauer;
                            }

                            if (result.zeitbuchungen[i].zeittyp.Id == (int)ZeitTyp.ZEITTYP.Arbeiten)
                            {
                                dayWorktime2 += result.zeitbuchungen[i].dauer;
                                TagWirdMitRuestzeitKorrigiert = result.zeitbuchungen[i].AutoWorktime;
                                auszahlung = true;
                                if (AnfangRuestzeitTag == new DateTimeOffset())
                                {
                                    AnfangRuestzeitTag = result.zeitbuchungen[i].von - result.Ruestzeit;
                                }
                            }
                        }
                        // Ruestzeit is added twice when the block has any work, once before and
                        // once after it: with 15 minutes, seven hours of work become 7.5 hours.
                        if (auszahlung == true)
                        {
                            dayWorktime2 = dayWorktime2 + result.Ruestzeit + result.Ruestzeit;
                            auszahlung = false;
                        }

                        // Net block time is gross work including Ruestzeit minus recorded pauses;
                        // it selects the applicable automatic deduction step.
                        TimeSpan DateTimeSpanToZero = dayWorktime2 - reinePausenzeit;

                        pausenabzugDefAttag1 = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, DateTimeSpanToZero);
                        if (TagWirdMitRuestzeitKorrigiert)
                        {
                            pausenabzugDefAttag1 = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, DateTimeSpanToZero);
                        }
                        TimeSpan? newPausenabzug = null;
                        // getPausendauer returns the block's pause total and reports the automatic
                        // addition through newPausenabzug; the call needs mitarbeiter.Abteilungen
                        // to hold at least one department.
                        TimeSpan reinePausenzeit2 = ArbeitstagService.getPausendauer(ref newPausenabzug, reinePausenzeit, reinePausenzeitKurz, pausenabzugDefAttag1, DateTimeSpanToZero, ref AutomPausenzeit, mitarbeiter.ID, mitarbeiter.Abteilungen[0].ID);
                        //desweiteren werden alle Zeitbuchungen nach der letzten 11 Std Pause zurückgegeben und analysiert. Der Auto Pausenabzug wird hinzugrechnet, 
                        //wenn die 6Std, 9Std Regel greift
                        TimeSpan reinePausenzeit2Anfang = new TimeSpan(0);
                        TimeSpan reinePausenzeitKurz2Anfang = new TimeSpan(0);
                        TimeSpan dayWorktime2Anfang = new TimeSpan(0);
                        DateTimeOffset AnfangRuestzeitTag2Anfang = new DateTimeOffset();

                        TagWirdMitRuestzeitKorrigiert = false;
                        // Second block: the same sums from the gap onward with its own anchor;
                        // auszahlung was reset, so the second Ruestzeit addition depends only on
                        // work in this block.
                        for (int i = buchungsende; i < result.zeitbuchungen.Count; i++)
                        {
                            if (result.zeitbuchungen[i].IsPause)
                            {
                                if (result.zeitbuchungen[i].dauer > kurzPausen)
                                {
                                    reinePausenzeitKurz2Anfang += result.zeitbuchungen[i].dauer;
                                }
                                reinePausenzeit2Anfang += result.zeitbuchungen[i].dauer;

                            }
                            if (result.zeitbuchungen[i].zeittyp.Id == (int)ZeitTyp.ZEITTYP.Arbeiten)
                            {
                                dayWorktime2Anfang += result.zeitbuchungen[i].dauer;
                                TagWirdMitRuestzeitKorrigiert = result.zeitbuchungen[i].AutoWorktime;
                                auszahlung = true;
                                if (AnfangRuestzeitTag2Anfang == new DateTimeOffset())
                                {
                                    AnfangRuestzeitTag2Anfang = result.zeitbuchungen[i].von - result.Ruestzeit;
                                }

                            }
                        }
                        if (auszahlung == true)
                        {
                            dayWorktime2Anfang = dayWorktime2Anfang + result.Ruestzeit + result.Ruestzeit;
                            auszahlung = false;
                        }
                        DateTimeSpanToZero = dayWorktime2Anfang - reinePausenzeit2Anfang;
                        pausenabzugDefAttag1 = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, DateTimeSpanToZero);

                        if (TagWirdMitRuestzeitKorrigiert)
                        {
                            pausenabzugDefAttag1 = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, DateTimeSpanToZero);
                        }

                        TimeSpan? newPausenabzug2Anfang = null;
                        TimeSpan pausendauer2Anfang = ArbeitstagService.getPausendauer(ref newPausenabzug2Anfang, reinePausenzeit2Anfang, reinePausenzeitKurz2Anfang, pausenabzugDefAttag1, DateTimeSpanToZero, ref AutomPausenzeit, mitarbeiter.ID, mitarbeiter.Abteilungen[0].ID);
                        // Keeps only the automatic share: each block's total from getPausendauer
                        // minus that block's recorded pauses, added up. Recorded 20 and 0 minutes
                        // with totals of 30 and 0 give 10 minutes.
                        result.DauerAutomatischerPausenabzug = reinePausenzeit2 - reinePausenzeit + pausendauer2Anfang - reinePausenzeit2Anfang;
                        //danach wird der Gesamtpausen-/Tagesarbeitszeitverhältnis geprüft und Pausenabzug wird aus der TagesarbeitszeitAlt abgezogen
                        if (result.tagesdatum < gesternLetzterZeitpunkt || (isBericht || (GlobalCache.Instance.GlobaleEinstellungen.AktTagImSaldoBeruecksichtigen && result.tagesdatum == gesternLetzterZeitpunkt)))
                        {
                            // Pause time counts only for days before gesternLetzterZeitpunkt, for
                            // reports, or for that day itself when the current day is to be
                            // included; otherwise Pausendauer is left as it is.
                            result.Pausendauer = reinePausenzeit2 + pausendauer2Anfang;
                        }
                        // Credited time grows by both blocks' gross work including Ruestzeit minus
                        // the pause time, on top of any holiday or absence credit set earlier.
                        TimeSpan zeitbuchungsdifferenz = dayWorktime2 + dayWorktime2Anfang - result.Pausendauer;
                        result.Tagesarbeitszeit += zeitbuchungsdifferenz;
                        // For surcharges the automatic deduction is turned into pause bookings, so
                        // the surcharge split below subtracts it like a recorded pause.
                        if (isZuschlagNeed && GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv)
                        {

                            List<PausenabzugDefinition> ListMitarbeiterPausenDef = EinstellungenService.GetPausenDefinitionOfMitarbeiter(mitarbeiter.ID, result.tagesdatum);
                            // Steps are sorted by deduction, largest first, and the remaining
                            // deduction is spread over them. Each step whose azVon hours do not
                            // exceed the block's work gets a pause starting azVon hours after the
                            // anchor, as long as the smaller of its increment and the remainder.
                            // With steps at 9 h (0.75, previous 0.5) and 6 h (0.5, previous 0), 45
                            // minutes to place and ten hours of work, the 9 h step gets 15 minutes
                            // and the 6 h step the remaining 30.
                            ListMitarbeiterPausenDef.Sort((x, y) => y.pausenabzug.CompareTo(x.pausenabzug));
                            if (newPausenabzug != null)
                            {


                                TimeSpan kpauze = newPausenabzug.Value;
                                foreach (PausenabzugDefinition kpauzeDef in ListMitarbeiterPausenDef)
                                {
                                    double azStd = kpauzeDef.azVon ?? 0;
                                    if (TimeSpanUtil.FromDoubleHours(azStd) <= (dayWorktime2) && kpauze > TimeSpan.FromHours(0))
                                    {
                                        TimeSpan diff = TimeSpan.FromHours(kpauzeDef.pausenabzug - kpauzeDef.pausenabzugStufeVorher);
                                        TimeSpan rDiff = diff - kpauze;

                                        Zeitbuchung zb = new Zeitbuchung();
                                        zb.zeittypId = (int)ZeitTyp.ZEITTYP.Pause;
                                        zb.zeittyp = new ZeitTyp { Id = (int)ZeitTyp.ZEITTYP.Pause };
                                        zb.von = AnfangRuestzeitTag + TimeSpanUtil.FromDoubleHours(azStd);

                                        zb.bis = zb.von + ((rDiff) >= TimeSpan.FromHours(0) ? kpauze : diff);

                                        kpauze -= (diff);


                                        result.zeitbuchungen.Add(zb);

                                    }
                                }
                            }

                            // The later block's share is spread the same way, anchored at its own
                            // start and compared with its own worked time.
                            if (newPausenabzug2Anfang != null)
                            {
                                TimeSpan kpauzeAlt = newPausenabzug2Anfang.Value;
                                foreach (PausenabzugDefinition kpauzeAltDef in ListMitarbeiterPausenDef)
                                {
                                    double azStd = kpauzeAltDef.azVon ?? 0;
                                    if (TimeSpanUtil.FromDoubleHours(azStd) <= (dayWorktime2Anfang) && kpauzeAlt > TimeSpan.FromHours(0))
                                    {
                                        TimeSpan diff = TimeSpan.FromHours(kpauzeAltDef.pausenabzug - kpauzeAltDef.pausenabzugStufeVorher);
                                        TimeSpan rDiff = diff - kpauzeAlt;

                                        Zeitbuchung zb = new Zeitbuchung();
                                        zb.zeittypId = (int)ZeitTyp.ZEITTYP.Pause;
                                        zb.zeittyp = new ZeitTyp { Id = (int)ZeitTyp.ZEITTYP.Pause };
                                        zb.von = AnfangRuestzeitTag2Anfang + TimeSpanUtil.FromDoubleHours(azStd);

                                        zb.bis = zb.von + ((rDiff) >= TimeSpan.FromHours(0) ? kpauzeAlt : diff);

                                        kpauzeAlt -= (diff);


                                        result.zeitbuchungen.Add(zb);

                                    }
                                }
                            }

                        }
                    }
                    else
                    {
                        // No gap of more than eleven hours: the whole day is evaluated as one
                        // block with the same pause and work sums as above.
                        TimeSpan kurzPausen = GlobalCache.Instance.kurzPausen.GetKurzPausen(referenzTagAnfang);
                        TimeSpan reinePausenzeit = new TimeSpan(0);
                        TimeSpan reinePausenzeitKurz = new TimeSpan(0);

                        DateTimeOffset AnfangRuestzeitTag = new DateTimeOffset();

                        TimeSpan tagesarbeitszeitAbzMinPausenzeitAlt = new TimeSpan(0);

                        foreach (Zeitbuchung zeitbuchung in result.zeitbuchungen)
                        {
                            if (zeitbuchung.IsPause)
                            {
                                if (zeitbuchung.dauer > kurzPausen)
                                {
                                    reinePausenzeitKurz += zeitbuchung.dauer;
                                }
                                reinePausenzeit += zeitbuchung.dauer;
                            }
                        }
                        result.ReinePausenzeit = reinePausenzeit;

                        // -> Der Tagesarbeitszeit wird anstelle der Bruttozeit die Nettozeit zugeordnet

                        bool auszahlung = false;
                        bool TagWirdMitRuestzeitKorrigiert = false;
                        foreach (Zeitbuchung zeitbuchung in result.zeitbuchungen)
                        {
                            if (zeitbuchung.zeittyp.Id == (int)ZeitTyp.ZEITTYP.Arbeiten)
                            {
                                tagesarbeitszeitAbzMinPausenzeitAlt += zeitbuchung.dauer;
                                TagWirdMitRuestzeitKorrigiert = zeitbuchung.AutoWorktime;
                                auszahlung = true;
                                if (AnfangRuestzeitTag == new DateTimeOffset())
                                {
                                    AnfangRuestzeitTag = zeitbuchung.von - result.Ruestzeit;
                                }
                            }
                        }
                        if (auszahlung == true)
                        {
                            tagesarbeitszeitAbzMinPausenzeitAlt = tagesarbeitszeitAbzMinPausenzeitAlt + result.Ruestzeit + result.Ruestzeit;
                            auszahlung = false;
                        }
                        // ReinePausenzeit and ReineTagesarbeitszeit keep the recorded pause and
                        // the gross work plus twice Ruestzeit, before any automatic deduction.
                        result.ReineTagesarbeitszeit = tagesarbeitszeitAbzMinPausenzeitAlt;

                        TimeSpan DateTimeSpanToZero = result.ReinePausenzeit;
                        // Milliseconds are dropped before subtracting pauses, so the deduction
                        // step is chosen on whole seconds: 6:00:00.900 counts as 6:00:00.
                        TimeSpan ReineTagesarbeitszeit00mS = new TimeSpan(result.ReineTagesarbeitszeit.Days, result.ReineTagesarbeitszeit.Hours, result.ReineTagesarbeitszeit.Minutes, result.ReineTagesarbeitszeit.Seconds);
                        PausenabzugDefinition pausenabzugDefAttag = null;
                        TimeSpan InvertetDateTimeSpan = ReineTagesarbeitszeit00mS;
                        InvertetDateTimeSpan = ReineTagesarbeitszeit00mS - DateTimeSpanToZero;
                        pausenabzugDefAttag = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, InvertetDateTimeSpan);
                        // When the day's last work booking is an automatic worktime booking, the
                        // deduction step is chosen by the target time instead of the net worked
                        // time.
                        if (TagWirdMitRuestzeitKorrigiert)
                        {
                            pausenabzugDefAttag = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, result.SollTagesarbeitszeit);
                        }
                        TimeSpan? newPausenabzug = null;
                        // reinePausenzeit is replaced by the total from getPausendauer, while the
                        // automatic share from newPausenabzug stays on the DTO and drives the
                        // pause bookings for surcharges.
                        reinePausenzeit = ArbeitstagService.getPausendauer(ref newPausenabzug, reinePausenzeit, reinePausenzeitKurz, pausenabzugDefAttag, InvertetDateTimeSpan, ref AutomPausenzeit, mitarbeiter.ID, mitarbeiter.Abteilungen[0].ID);
                        result.DauerAutomatischerPausenabzug = newPausenabzug;
                        if (result.tagesdatum < gesternLetzterZeitpunkt || (isBericht || (GlobalCache.Instance.GlobaleEinstellungen.AktTagImSaldoBeruecksichtigen && result.tagesdatum == gesternLetzterZeitpunkt)))
                        {
                            result.Pausendauer = reinePausenzeit;
                        }
                        // Credited time grows by gross work plus Ruestzeit minus the pause time;
                        // when Pausendauer was not set above, the value already on the DTO is
                        // subtracted.
                        TimeSpan zeitbuchungsdifferenz = result.ReineTagesarbeitszeit - result.Pausendauer;
                        result.Tagesarbeitszeit += zeitbuchungsdifferenz;
                        if (isZuschlagNeed && GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv)
                        {
                            if (result.DauerAutomatischerPausenabzug != null)
                            {
                                TimeSpan kpauze = result.DauerAutomatischerPausenabzug.Value;

                                List<PausenabzugDefinition> ListMitarbeiterPausenDef = EinstellungenService.GetPausenDefinitionOfMitarbeiter(mitarbeiter.ID, result.tagesdatum);
                                ListMitarbeiterPausenDef.Sort((x, y) => y.pausenabzug.CompareTo(x.pausenabzug));
                                foreach (PausenabzugDefinition kpauzeDef in ListMitarbeiterPausenDef)
                                {
                                    double azStd = kpauzeDef.azVon ?? 0;
                                    // A step applies only when its azVon hours fit into the day's
                                    // gross work including Ruestzeit and some deduction is still
                                    // left to place.
                                    if (TimeSpanUtil.FromDoubleHours(azStd) <= result.ReineTagesarbeitszeit && kpauze > TimeSpan.FromHours(0))
                                    {
                                        TimeSpan diff = TimeSpan.FromHours(kpauzeDef.pausenabzug - kpauzeDef.pausenabzugStufeVorher);
                                        TimeSpan rDiff = diff - kpauze;

                                        Zeitbuchung zb = new Zeitbuchung();
                                        zb.zeittypId = (int)ZeitTyp.ZEITTYP.Pause;
                                        zb.zeittyp = new ZeitTyp { Id = (int)ZeitTyp.ZEITTYP.Pause };
                                        zb.von = AnfangRuestzeitTag + TimeSpanUtil.FromDoubleHours(azStd);

                                        zb.bis = zb.von + ((rDiff) >= TimeSpan.FromHours(0) ? kpauze : diff);

                                        kpauze -= (diff);


                                        result.zeitbuchungen.Add(zb);

                                    }
                                }
                            }



                        }


                    }
                }
                else
                {

                    //für die letzte Buchung des Tages wird der Auto-Pausenabzug auf Pausenketten ermittelt
                    TimeSpan kurzPausen = GlobalCache.Instance.kurzPausen.GetKurzPausen(referenzTagAnfang);
                    // Zero or one booking: no gap search is possible, so the day is evaluated as a
                    // single block exactly as in the no-gap case above.
                    TimeSpan reinePausenzeit = new TimeSpan(0);
                    TimeSpan reinePausenzeitKurz = new TimeSpan(0);

                    DateTimeOffset AnfangRuestzeitTag = new DateTimeOffset();

                    TimeSpan tagesarbeitszeitAbzMinPausenzeitAlt = new TimeSpan(0);

                    foreach (Zeitbuchung zeitbuchung in result.zeitbuchungen)
                    {
                        if (zeitbuchung.IsPause)
                        {
                            if (zeitbuchung.dauer > kurzPausen)
                            {
                                reinePausenzeitKurz += zeitbuchung.dauer;
                            }
                            reinePausenzeit += zeitbuchung.dauer;
                        }
                    }
                    result.ReinePausenzeit = reinePausenzeit;

                    // -> Der Tagesarbeitszeit wird anstelle der Bruttozeit die Nettozeit zugeordnet
                    bool auszahlung = false;
                    bool TagWirdMitRuestzeitKorrigiert = false;
                    foreach (Zeitbuchung zeitbuchung in result.zeitbuchungen)
                    {
                        if (zeitbuchung.zeittyp.Id == (int)ZeitTyp.ZEITTYP.Arbeiten)
                        {
                            tagesarbeitszeitAbzMinPausenzeitAlt += zeitbuchung.dauer;
                            TagWirdMitRuestzeitKorrigiert = zeitbuchung.AutoWorktime;
                            auszahlung = true;
                            if (AnfangRuestzeitTag == new DateTimeOffset())
                            {
                                AnfangRuestzeitTag = zeitbuchung.von - result.Ruestzeit;
                            }
                        }
                    }
                    if (auszahlung == true)
                    {
                        tagesarbeitszeitAbzMinPausenzeitAlt = tagesarbeitszeitAbzMinPausenzeitAlt + result.Ruestzeit + result.Ruestzeit;
                        auszahlung = false;
                    }
                    result.ReineTagesarbeitszeit = tagesarbeitszeitAbzMinPausenzeitAlt;

                    TimeSpan DateTimeSpanToZero = result.ReinePausenzeit;
                    TimeSpan ReineTagesarbeitszeit00mS = new TimeSpan(result.ReineTagesarbeitszeit.Days, result.ReineTagesarbeitszeit.Hours, result.ReineTagesarbeitszeit.Minutes, result.ReineTagesarbeitszeit.Seconds);
                    PausenabzugDefinition pausenabzugDefAttag = null;
                    TimeSpan InvertetDateTimeSpan = ReineTagesarbeitszeit00mS;
                    InvertetDateTimeSpan = ReineTagesarbeitszeit00mS - DateTimeSpanToZero;
                    pausenabzugDefAttag = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, InvertetDateTimeSpan);
                    // As in the single-block case above, an automatic worktime booking last in the
                    // day makes the target time choose the deduction step.
                    if (TagWirdMitRuestzeitKorrigiert)
                    {
                        pausenabzugDefAttag = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiter.ID, result.tagesdatum, result.SollTagesarbeitszeit);
                    }
                    TimeSpan? newPausenabzug = null;
                    reinePausenzeit = ArbeitstagService.getPausendauer(ref newPausenabzug, reinePausenzeit, reinePausenzeitKurz, pausenabzugDefAttag, InvertetDateTimeSpan, ref AutomPausenzeit, mitarbeiter.ID, mitarbeiter.Abteilungen[0].ID);
                    result.DauerAutomatischerPausenabzug = newPausenabzug;
                    // The same date rule as above decides whether the computed pause is stored and
                    // subtracted.
                    if (result.tagesdatum < gesternLetzterZeitpunkt || (isBericht || (GlobalCache.Instance.GlobaleEinstellungen.AktTagImSaldoBeruecksichtigen && result.tagesdatum == gesternLetzterZeitpunkt)))
                    {
                        result.Pausendauer = reinePausenzeit;
                    }
                    TimeSpan zeitbuchungsdifferenz = result.ReineTagesarbeitszeit - result.Pausendauer;
                    result.Tagesarbeitszeit += zeitbuchungsdifferenz;

                    if (isZuschlagNeed && GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv)
                    {
                        if (result.DauerAutomatischerPausenabzug != null)
                        {
                            TimeSpan kpauze = result.DauerAutomatischerPausenabzug.Value;

                            List<PausenabzugDefinition> ListMitarbeiterPausenDef = EinstellungenService.GetPausenDefinitionOfMitarbeiter(mitarbeiter.ID, result.tagesdatum);
                            ListMitarbeiterPausenDef.Sort((x, y) => y.pausenabzug.CompareTo(x.pausenabzug));
                            foreach (PausenabzugDefinition kpauzeDef in ListMitarbeiterPausenDef)
                            {
                                double azStd = kpauzeDef.azVon ?? 0;
                                if (TimeSpanUtil.FromDoubleHours(azStd) <= result.ReineTagesarbeitszeit && kpauze > TimeSpan.FromHours(0))
                                {
                                    TimeSpan diff = TimeSpan.FromHours(kpauzeDef.pausenabzug - kpauzeDef.pausenabzugStufeVorher);
                                    TimeSpan rDiff = diff - kpauze;

                                    Zeitbuchung zb = new Zeitbuchung();
                                    zb.zeittypId = (int)ZeitTyp.ZEITTYP.Pause;
                                    zb.zeittyp = new ZeitTyp { Id = (int)ZeitTyp.ZEITTYP.Pause };
                                    zb.von = AnfangRuestzeitTag + TimeSpanUtil.FromDoubleHours(azStd);

                                    zb.bis = zb.von + ((rDiff) >= TimeSpan.FromHours(0) ? kpauze : diff);

                                    kpauze -= (diff);


                                    result.zeitbuchungen.Add(zb);

                                }
                            }
                        }



                    }



                }
            }

            // The holiday counter grows by 0.5 for a half holiday and 1 for a full one, whatever
            // the date relative to gesternLetzterZeitpunkt.
            if (result.IsFeiertag)
            {
                if (result.istHalbFeiertag)
                {
                    Feiertage = Feiertage + 0.5;
                }
                else
                {
                    Feiertage = Feiertage + 1;
                }
            }

            // aufsummieren wenn die Planzeiten in der Zukunft liegen nicht mehr berücksichtigen
            if ((result.tagesdatum < gesternLetzterZeitpunkt) || isBericht)
            {
                // Later days stay out of the week and month sums unless a report is built; a day
                // equal to gesternLetzterZeitpunkt is not added here even when its pause was
                // stored above.
                sollMonatsarbeitszeit = sollMonatsarbeitszeit + result.SollTagesarbeitszeit;
                sollWochenarbeitszeit = sollWochenarbeitszeit + result.SollTagesarbeitszeit;
                monatsarbeitszeit = monatsarbeitszeit + result.Tagesarbeitszeit;
                monatsPauseZeit = monatsPauseZeit + result.Pausendauer;
                wochenarbeitszeit = wochenarbeitszeit + result.Tagesarbeitszeit;
            }

            // Prüfung anhand der KW
            if (DateTimeUtil.GetLastDayOfWeek(referenzTagAnfang, CultureInfo.CurrentCulture) == referenzTagAnfang)
            {
                // Weekly sums reach the DTO only on the culture's last weekday, so DTOs of other
                // days do not receive them from this call.
                result.WochenSoll = sollWochenarbeitszeit;
                result.Wochensumme = wochenarbeitszeit;
            }


            //Zuschlag ermittlung

            if (isZuschlagNeed && GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv)
            {

                // Surcharge classification is skipped for the whole day when its surcharge type is
                // NotActive.
                ZuschlagTyp zuschlagTyp = GlobalCache.Instance.ZuschlagEinstellungen.GetZuschlagTyp(referenzTagAnfang);

                if (zuschlagTyp != ZuschlagTyp.NotActive)
                {
                    DateTimeOffset? NachtarbeitVon = null;
                    DateTimeOffset? NachtarbeitBis = null;

                    // The noon mark sits 12 hours after midnight. On a half holiday only pieces
                    // starting at or after noon get a holiday class, and bookings are cut at noon
                    // of this and the next day so each piece has a single class.
                    bool StandartArbeitszeitXState = true;
                    double StandartArbeitszeitX1 = 12;

                    bool samstags = GlobalCache.Instance.ZuschlagEinstellungen.GetSamtagsArbeit(referenzTagAnfang);
                    bool sonntags = GlobalCache.Instance.ZuschlagEinstellungen.GetSonntagsArbeit(referenzTagAnfang);
                    bool Holiday = GlobalCache.Instance.ZuschlagEinstellungen.GetFeiertageArbeit(referenzTagAnfang);
                    bool DoubleHolidaySurchargeOnWeekend = GlobalCache.Instance.GlobaleEinstellungen.DoubleHolidaySurchargeOnWeekend;
                    bool nightshift = GlobalCache.Instance.ZuschlagEinstellungen.GetNachtarbeit(referenzTagAnfang);
                    // Night window bounds are only built when night surcharges apply for the day;
                    // otherwise both stay null and no night cut points are added.
                    if (nightshift)
                    {
                        double? NightShiftTimeFrom = GlobalCache.Instance.ZuschlagEinstellungen.GetNachtarbeitVon(referenzTagAnfang);
                        double? NightShiftTimeTo = GlobalCache.Instance.ZuschlagEinstellungen.GetNachtarbeitBis(referenzTagAnfang);
                        // An end hour above the start hour keeps the window within this day,
                        // otherwise it begins on the previous evening: 22 to 6 gives previous day
                        // 22:00 to this day 06:00, 0 to 6 gives 00:00 to 06:00 of this day.
                        if (NightShiftTimeTo.Value > NightShiftTimeFrom.Value)
                        {
                            NachtarbeitVon = referenzTagAnfang.AddHours(NightShiftTimeFrom.Value);
                            NachtarbeitBis = referenzTagAnfang.AddHours(NightShiftTimeTo.Value);
                        }
                        else
                        {
                            NachtarbeitVon = referenzTagAnfang.AddDays(-1).AddHours(NightShiftTimeFrom.Value);
                            NachtarbeitBis = referenzTagAnfang.AddHours(NightShiftTimeTo.Value);
                        }
                    }
                    // Each booking is cut at its start and end, the noon marks, the night window
                    // edges and their copies one day later, and midnight at the end of this day;
                    // sorted, the cut points form consecutive pieces, each classified by its
                    // start.
                    List<DateTimeOffset> splitDates = new List<DateTimeOffset>();
                    List<Zeitbuchung> PausenZeitbuchung = new List<Zeitbuchung>();
                    bool isExtendByHoliday = false;
                    foreach (Zeitbuchung zb in result.zeitbuchungen)
                    {
                        splitDates.Clear();

                        //Für AZ Zuschläge müssen die Arbeitszeitbuchungen vom Sollarbeitszeitbeginn laufen
                        if (zb.zeittyp.Id == TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE)
                        {
                            // For stamps of the check-in/check-out type, Ruestzeit widens the
                            // booking on both sides when ZuschlagMitRuestzeit is set; the noon and
                            // night tests always use the widened bounds.
                            if (GlobalCache.Instance.GlobaleEinstellungen.ZuschlagMitRuestzeit)
                            {
                                splitDates.Add(zb.von - result.Ruestzeit);
                                splitDates.Add(zb.bis + result.Ruestzeit);
                            }
                            else
                            {
                                splitDates.Add(zb.von);
                                splitDates.Add(zb.bis);
                            }
                            if (StandartArbeitszeitXState && zb.von - result.Ruestzeit < referenzTagAnfang.AddHours(StandartArbeitszeitX1))
                            {
                                if ((zb.von - result.Ruestzeit < referenzTagAnfang.AddHours(StandartArbeitszeitX1) && zb.bis + result.Ruestzeit > referenzTagAnfang.AddHours(StandartArbeitszeitX1)))
                                {
                                    splitDates.Add(referenzTagAnfang.AddHours(StandartArbeitszeitX1));
                                }
                                if (zb.von - result.Ruestzeit < referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1))
                                {
                                    if (zb.bis + result.Ruestzeit > referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1))
                                    {
                                        splitDates.Add(referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1));
                                    }
                                }
                            }
                            if (nightshift)
                            {
                                if (zb.von - result.Ruestzeit < NachtarbeitVon && zb.bis + result.Ruestzeit > NachtarbeitVon)
                                {
                                    // Night and midnight cut points skip values already present,
                                    // such as a night start at 12:00 that coincides with the noon
                                    // mark.
                                    if (!splitDates.Any(z => z == NachtarbeitVon))
                                    {
                                        splitDates.Add(NachtarbeitVon.Value);
                                    }
                                }
                                else if (zb.von - result.Ruestzeit < NachtarbeitVon.Value.AddDays(1) && zb.bis + result.Ruestzeit > NachtarbeitVon.Value.AddDays(1))
                                {
                                    if (!splitDates.Any(z => z == NachtarbeitVon.Value.AddDays(1)))
                                    {
                                        // Only one of the two window starts is cut per booking;
                                        // the copy one day later is used only when the booking
                                        // does not cross the unshifted start.
                                        splitDates.Add(NachtarbeitVon.Value.AddDays(1));
                                    }
                                }
                                if (zb.von - result.Ruestzeit < NachtarbeitBis && zb.bis + result.Ruestzeit > NachtarbeitBis)
                                {
                                    if (!splitDates.Any(z => z == NachtarbeitBis))
                                    {
                                        splitDates.Add(NachtarbeitBis.Value);
                                    }
                                }
                                else if (zb.von - result.Ruestzeit < NachtarbeitBis.Value.AddDays(1) && zb.bis + result.Ruestzeit > NachtarbeitBis.Value.AddDays(1))
                                {
                                    if (!splitDates.Any(z => z == NachtarbeitBis.Value.AddDays(1)))
                                    {
                                        splitDates.Add(NachtarbeitBis.Value.AddDays(1));
                                    }
                                }
                            }
                        }
                        else
                        {
                            splitDates.Add(zb.von);
                            splitDates.Add(zb.bis);

                            if (StandartArbeitszeitXState && zb.von < referenzTagAnfang.AddHours(StandartArbeitszeitX1))
                            {
                                if ((zb.von < referenzTagAnfang.AddHours(StandartArbeitszeitX1) && zb.bis > referenzTagAnfang.AddHours(StandartArbeitszeitX1)))
                                {
                                    splitDates.Add(referenzTagAnfang.AddHours(StandartArbeitszeitX1));
                                }
                                if (zb.von < referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1))
                                {
                                    if (zb.bis > referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1))
                                    {
                                        splitDates.Add(referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1));
                                    }
                                }
                            }
                            if (nightshift)
                            {
                                if (zb.von < NachtarbeitVon && zb.bis > NachtarbeitVon)
                                {
                                    if (!splitDates.Any(z => z == NachtarbeitVon))
                                    {
                                        splitDates.Add(NachtarbeitVon.Value);
                                    }
                                }
                                else if (zb.von < NachtarbeitVon.Value.AddDays(1) && zb.bis > NachtarbeitVon.Value.AddDays(1))
                                {
                                    if (!splitDates.Any(z => z == NachtarbeitVon.Value.AddDays(1)))
                                    {
                                        splitDates.Add(NachtarbeitVon.Value.AddDays(1));
                                    }
                                }
                                if (zb.von < NachtarbeitBis && zb.bis > NachtarbeitBis)
                                {
                                    if (!splitDates.Any(z => z == NachtarbeitBis))
                                    {
                                        splitDates.Add(NachtarbeitBis.Value);
                                    }
                                }
                                else if (zb.von < NachtarbeitBis.Value.AddDays(1) && zb.bis > NachtarbeitBis.Value.AddDays(1))
                                {
                                    if (!splitDates.Any(z => z == NachtarbeitBis.Value.AddDays(1)))
                                    {
                                        splitDates.Add(NachtarbeitBis.Value.AddDays(1));
                                    }
                                }
                            }
                        }

                        // Pause bookings, recorded or inserted above, are collected for removal
                        // from the DTO once the split is done.
                        if (zb.zeittyp.Id == (int)ZeitTyp.ZEITTYP.Pause)
                        {
                            PausenZeitbuchung.Add(zb);
                        }

                        // A booking running past midnight is cut there, so its part on the next
                        // day is checked against the next day's holiday.
                        if (zb.von < referenzTagAnfang.AddDays(1) && zb.bis > referenzTagAnfang.AddDays(1))
                        {
                            if (!splitDates.Any(z => z == referenzTagAnfang.AddDays(1)))
                            {
                                splitDates.Add(referenzTagAnfang.AddDays(1));
                            }
                        }

                        splitDates = splitDates.OrderBy(z => z).ToList();

                        // Each piece runs from one cut point to the next; its class starts as no
                        // surcharge and is built from the weekday, holiday and night state at its
                        // start.
                        for (int i = 0; i < splitDates.Count - 1; i++)
                        {

                            ZuschlagComb zusClass = ZuschlagComb.NoZuschlag;

                            // A piece counts as night work when its start lies in this day's night
                            // window or in the same window one day later; for 22 to 6 that covers
                            // previous 22:00 to 06:00 and 22:00 to next 06:00.
                            bool istNachtarbeit = nightshift
                                && ((splitDates[i] >= NachtarbeitVon.Value && splitDates[i] < NachtarbeitBis.Value)
                                    || (splitDates[i] >= NachtarbeitVon.Value.AddDays(1) && splitDates[i] < NachtarbeitBis.Value.AddDays(1)));

                            // Shift surcharge: Saturday or Sunday first, then upgraded to its
                            // holiday variant, then to its night variant, so every combination
                            // maps to one class.
                            if (zuschlagTyp == ZuschlagTyp.Schichtzuschlag)
                            {
                                if (samstags && splitDates[i].DayOfWeek == System.DayOfWeek.Saturday)
                                {
                                    zusClass = ZuschlagComb.Saturday;
                                }
                                else if (sonntags && splitDates[i].DayOfWeek == System.DayOfWeek.Sunday)
                                {
                                    zusClass = ZuschlagComb.Sunday;
                                }
                                if (Holiday)
                                {
                                    // Pieces before midnight use this day's holiday state; later
                                    // pieces look the next day up in the employee's holiday list.
                                    if (splitDates[i] < referenzTagAnfang.AddDays(1))
                                    {
                                        if (result.IsFeiertag)
                                        {
                                            // With a half holiday, a piece from 10:00 to 12:00
                                            // keeps its weekday class and the piece from 12:00 on
                                            // becomes holiday; with a full holiday every piece
                                            // does.
                                            if (StandartArbeitszeitXState)
                                            {
                                                if (splitDates[i] >= referenzTagAnfang.AddHours(StandartArbeitszeitX1))
                                                {
                                                    if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayHoliday; }
                                                    else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayHoliday; }
                                                    else { zusClass = ZuschlagComb.Holiday; }
                                                }
                                                else if (!result.istHalbFeiertag)
                                                {
                                                    if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayHoliday; }
                                                    else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayHoliday; }
                                                    else { zusClass = ZuschlagComb.Holiday; }
                                                }
                                            }
                                            else
                                            {
                                                if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayHoliday; }
                                                else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayHoliday; }
                                                else { zusClass = ZuschlagComb.Holiday; }
                                            }

                                        }

                                    }
                                    else
                                    {
                                        // FeiertagPrufen applies the same rule as the day's own
                                        // holiday flags, but to the following day's date.
                                        bool IsFeiertag = false;
                                        bool IsHalbFeiertag = false;
                                        FeiertagPrufen(out IsFeiertag, out IsHalbFeiertag, um4maFeiertage, referenzTagAnfang.AddDays(1));

                                        if (IsFeiertag)
                                        {
                                            if (StandartArbeitszeitXState)
                                            {
                                                if (splitDates[i] >= referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1))
                                                {
                                                    if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayHoliday; }
                                                    else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayHoliday; }
                                                    else { zusClass = ZuschlagComb.Holiday; }
                                                }
                                                else if (!IsHalbFeiertag)
                                                {
                                                    if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayHoliday; }
                                                    else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayHoliday; }
                                                    else { zusClass = ZuschlagComb.Holiday; }
                                                }
                                            }
                                            else
                                            {
                                                if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayHoliday; }
                                                else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayHoliday; }
                                                else { zusClass = ZuschlagComb.Holiday; }
                                            }
                                        }
                                    }
                                }
                                if (istNachtarbeit)
                                {
                                    if (zusClass == ZuschlagComb.NoZuschlag) { zusClass = ZuschlagComb.Nightshift; }
                                    else if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayNightshift; }
                                    else if (zusClass == ZuschlagComb.SaturdayHoliday) { zusClass = ZuschlagComb.SaturdayHolidayNightshift; }
                                    else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayNightshift; }
                                    else if (zusClass == ZuschlagComb.SundayHoliday) { zusClass = ZuschlagComb.SundayHolidayNightshift; }
                                    else if (zusClass == ZuschlagComb.Holiday) { zusClass = ZuschlagComb.HolidayNightshift; }
                                }
                            }
                            else
                            {
                                // Other surcharge types: the weekday class is combined with
                                // holiday and night through GetHoherer, called with the piece's
                                // date, the current class, the new class and the double-surcharge
                                // flag.
                                if (samstags && splitDates[i].DayOfWeek == System.DayOfWeek.Saturday)
                                {
                                    zusClass = ZuschlagComb.Saturday;
                                }
                                else if (sonntags && splitDates[i].DayOfWeek == System.DayOfWeek.Sunday)
                                {
                                    zusClass = ZuschlagComb.Sunday;
                                }
                                if (Holiday)
                                {
                                    // One expression applies the noon rule of the shift branch: a
                                    // full holiday always qualifies, a half holiday only from
                                    // 12:00.
                                    bool istFeiertagszeit;
                                    if (splitDates[i] < referenzTagAnfang.AddDays(1))
                                    {
                                        istFeiertagszeit = result.IsFeiertag
                                            && (!StandartArbeitszeitXState || splitDates[i] >= referenzTagAnfang.AddHours(StandartArbeitszeitX1) || !result.istHalbFeiertag);
                                    }
                                    else
                                    {
                                        bool IsFeiertag = false;
                                        bool IsHalbFeiertag = false;
                                        FeiertagPrufen(out IsFeiertag, out IsHalbFeiertag, um4maFeiertage, referenzTagAnfang.AddDays(1));
                                        istFeiertagszeit = IsFeiertag
                                            && (!StandartArbeitszeitXState || splitDates[i] >= referenzTagAnfang.AddDays(1).AddHours(StandartArbeitszeitX1) || !IsHalbFeiertag);
                                    }
                                    if (istFeiertagszeit)
                                    {
                                        zusClass = GlobalCache.Instance.ZuschlagEinstellungen.GetHoherer(splitDates[i].Date, zusClass, ZuschlagComb.Holiday, DoubleHolidaySurchargeOnWeekend);
                                    }
                                }
                                if (istNachtarbeit)
                                {
                                    // For Standardzuschlag with a Saturday, Sunday or holiday
                                    // class already set, night work picks the matching night
                                    // variant; in every other case GetHoherer decides between the
                                    // current class and night.
                                    if (zuschlagTyp == ZuschlagTyp.Standardzuschlag && zusClass != ZuschlagComb.NoZuschlag)
                                    {
                                        if (zusClass == ZuschlagComb.Saturday) { zusClass = ZuschlagComb.SaturdayNightshift; }
                                        else if (zusClass == ZuschlagComb.Sunday) { zusClass = ZuschlagComb.SundayNightshift; }
                                        else if (zusClass == ZuschlagComb.Holiday) { zusClass = ZuschlagComb.HolidayNightshift; }
                                    }
                                    else
                                    {
                                        zusClass = GlobalCache.Instance.ZuschlagEinstellungen.GetHoherer(splitDates[i].Date, zusClass, ZuschlagComb.Nightshift, DoubleHolidaySurchargeOnWeekend);
                                    }
                                }
                            }

                            // Work pieces add their duration with the class's value to
                            // zuschlagWerte; pause and Gleittag pieces remove theirs, so inserted
                            // automatic pauses reduce surcharge time. Pieces of other types change
                            // nothing.
                            if (zusClass != ZuschlagComb.NoZuschlag)
                            {

                                TimeSpan dur = splitDates[i + 1] - splitDates[i];
                                //Buchung nach Arbeit und Pause sortieren
                                if (zb.zeittyp.Id == (int)ZeitTyp.ZEITTYP.Arbeiten)
                                {
                                    double value = GlobalCache.Instance.ZuschlagEinstellungen.GetZuschlagValue(referenzTagAnfang, zusClass, DoubleHolidaySurchargeOnWeekend);
                                    // isExtendByHoliday takes the IsTaxFree result for each work
                                    // piece and is handed on with that piece's value.
                                    isExtendByHoliday = GlobalCache.Instance.ZuschlagEinstellungen.IsTaxFree(referenzTagAnfang, zusClass);
                                    zuschlagWerte.AddTagValue(zusClass, splitDates[i].Date, dur, value, isExtendByHoliday);
                                }
                                else if (zb.zeittyp.Id == (int)ZeitTyp.ZEITTYP.Gleittag || zb.zeittyp.Id == (int)ZeitTyp.ZEITTYP.Pause)
                                {
                                    double value = GlobalCache.Instance.ZuschlagEinstellungen.GetZuschlagValue(referenzTagAnfang, zusClass, DoubleHolidaySurchargeOnWeekend);
                                    zuschlagWerte.RemoveValue(zusClass, splitDates[i].Date, dur, value);
                                }
                            }
                        }
                    }
                    //für alle Pausenzeiten gilt pauschale Zuschlagsbefreiung

                    foreach (Zeitbuchung pausenZeitbuchung in PausenZeitbuchung)
                    {
                        // Every pause-type booking, recorded or inserted for surcharges, is
                        // removed from the DTO's booking list here; this happens only when
                        // surcharges are computed for the day.
                        result.zeitbuchungen.Remove(pausenZeitbuchung);
                    }

                }
            }
            return result;
        }

        /// <summary>
        /// Adds a rate for each approved STAND_BY entry of the day and leaves sick days alone.
        /// Holidays and half holidays use noWorkdayRate; other days use workdayRate when the day
        /// has positive worktime and noWorkdayRate otherwise. A null rate adds nothing: two
        /// approved entries with rates 1 and 0.5 on a working day add 1.5 to StandByDaySum.
        /// </summary>
        private static void BerechneStandByDaySum(AuswertungMonatsberichtTagDto tagDto, Mitarbeiter mitarbeiter, AbsenceUser um4ma)
        {
            List<CalendarEntry> standByList = tagDto.CalendarEntrysDaten.GetForEinTag(tagDto.tagesdatum).Where(e => e.Type.CalClass == "STAND_BY" && e.ActualStatus == "APPROVAL").ToList();

            // ToList never yields null, so for days without stand-by the empty count is what ends
            // the method.
            if (standByList == null || standByList.Count <= 0 || tagDto.istKrankheitTag)
            {
                return;
            }
            decimal? wt = GetWorkTimeOnDay(tagDto.tagesdatum, mitarbeiter).Worktime;
            if (wt == null)
            {
                if (SingletoneUM4.Instance.am.IstHistorischeArbeitszeitAktiv(mitarbeiter.ID))
                {
                    ArbeitszeitDefinition azdef = ArbeitstagService.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(um4ma.ID, tagDto.tagesdatum);
                    wt = azdef.BerechnetTimeInMinuten();
                }
                else
                {
                    wt = (decimal)um4ma.WorkTimeOnDay(tagDto.tagesdatum.DayOfWeek);
                }
            }
            foreach (CalendarEntry standByDay in standByList)
            {
                decimal? standby = null;

                // Holidays take precedence over worktime, so a holiday with planned minutes still
                // uses the no-workday rate.
                if (tagDto.IsFeiertag || tagDto.istHalbFeiertag)
                {
                    standby = standByDay.Type.noWorkdayRate;
                }
                else
                {
                    if (wt != null && wt > 0)
                    {
                        standby = standByDay.Type.workdayRate;
                    }
                    else
                    {
                        standby = standByDay.Type.noWorkdayRate;
                    }
                }

                if (standby != null)
                {
                    tagDto.StandByDaySum += ((decimal)standby);
                }
            }
        }



        /// <summary>
        /// Gross worked time of a day: only bookings of type Arbeiten are summed, without
        /// previous-day stamps, Ruestzeit or pause deduction, so it can differ from the credited
        /// time of ErmittleTagesdaten.
        /// </summary>
        public static TimeSpan GetReineTagesarbeitszeit(DateTime tag, ulong userId)
        {
            TimeSpan result = new TimeSpan();

            List<ZeiterfassungZeitstempel> lastTagStempel = null;
            bool timestampsFromPeriodOrDB = false;
            List<ZeiterfassungZeitstempel> tagStempel = ArbeitstagService.GetDayZeitstempelsFromPeriodOrFromDB(tag, ref timestampsFromPeriodOrDB, lastTagStempel, userId, GlobalCache.Instance.TempZeitstempelCache, true);

            List<Zeitbuchung> tagZeitbuchung = new List<Zeitbuchung>();
            ZeitstempelService.ErmittleZeitbuchungenAusZeitstempeln(ref tagZeitbuchung, tagStempel, userId); // erstellt die Zeitbuchungen aus den Zeitstempel

            foreach (Zeitbuchung zb in tagZeitbuchung)
            {
                if (zb.zeittyp.Id == (int)ZeitTyp.ZEITTYP.Arbeiten)
                {
                    result += zb.dauer;
                }
            }

            return result;
        }






        /// <summary>
        /// Builds a one-line text with user ID, short date in the current culture, the result in
        /// minutes and the target value, framed by asterisks.
        /// </summary>
        private static string Fehlermeldung(ulong userId, DateTime referenzTagAnfang, TimeSpan spanNew, decimal wtSollWertMinuten)
        {
            string fehlerUser = "UserId: " + userId.ToString();
            string fehlerDatum = "; Datum: " + referenzTagAnfang.ToShortDateString();
            string fehlerResult = "; Result: " + spanNew.TotalMinutes.ToString() + "min";
            string fehlerWt = "; wtSoll: " + wtSollWertMinuten.ToString();

            return "*** SollTagesarbeitszeit: " + fehlerUser + fehlerDatum + fehlerResult + fehlerWt + ".***";
        }

        /// <summary>
        /// Stores the first holiday of the day whose VacationSubtractionValue is below 1 on the DTO
        /// and stops; holidays with a value of 1 or more never mark the day.
        /// </summary>
        private static void BehandleAnwesDetailsWegenFeiertag(ref AuswertungMonatsberichtTagDto Result, List<CalendarDate> um4maFeiertage, DateTime referenzTagAnfang)
        {
            foreach (CalendarDate ftag in um4maFeiertage)
            {
                if (ftag.VacationSubtractionValue < 1 && ftag.GetHolidayValue(referenzTagAnfang.Year) == referenzTagAnfang)
                {
                    Result.Feiertage = ftag;

                    return;
                }

            }

        }
        /// <summary>
        /// A matching holiday with value 0 is a full holiday, any other value below 1 a half
        /// holiday; the first match decides, and no match leaves both flags false.
        /// </summary>
        private static void FeiertagPrufen(out bool istFeiertag, out bool istHalbFeiertag, List<CalendarDate> um4maFeiertage, DateTime referenzTagAnfang)
        {
            istFeiertag = false;
            istHalbFeiertag = false;
            foreach (CalendarDate ftag in um4maFeiertage)
            {
                if (ftag.VacationSubtractionValue < 1 && ftag.GetHolidayValue(referenzTagAnfang.Year) == referenzTagAnfang)
                {
                    if (ftag.VacationSubtractionValue == 0)
                    {
                        istFeiertag = true;
                        istHalbFeiertag = false;
                        return;
                    }
                    else
                    {
                        istFeiertag = true;
                        istHalbFeiertag = true;
                        return;
                    }
                }

            }

        }

        /// <summary>
        /// Accepts moments from the start of the month before entry up to the end of the entry
        /// month, both bounds exclusive. For entry on day 15 of month M the window runs from the
        /// first of M−1 at midnight to the first of M+1 at midnight; that exact first instant gives
        /// false, any later moment up to the end of M gives true. Without an entry date the result
        /// is false and eintrittsdatum stays unchanged.
        /// </summary>
        public static bool IsMonatDesEintritts(ulong mitarbeiterid, DateTime monat, ref DateTime? eintrittsdatum)
        {
            bool result = false;
            Zeiterfassung.Data.User user = AbsenceManagementConversions.ToZeiterfassungUser(GetUser(mitarbeiterid));
            if (user.EntryDate != null)
            {
                DateTime value = (DateTime)user.EntryDate;
                eintrittsdatum = value;
                // new DateTimeOffset(DateTime) takes the offset from the value's Kind, the local
                // offset for local or unspecified values, and both bounds reuse it.
                DateTimeOffset eintrittsdatum2 = new DateTimeOffset(value);
                // vom Monat vor dem Eintritt bis zum Ende des Eintrittsmonats wird erlaubt
                DateTimeOffset von = new DateTimeOffset(value.Year, value.Month, 1, 0, 0, 0, eintrittsdatum2.Offset).AddMonths(-1);
                // The last day at 23:59:59 plus one second is midnight of the next month's first
                // day, which the strict comparison excludes.
                DateTimeOffset bis = new DateTimeOffset(value.Year, value.Month, DateTime.DaysInMonth(value.Year, value.Month), 23, 59, 59, eintrittsdatum2.Offset).AddSeconds(1);
                if (monat > von && monat < bis)
                {
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Goes through the single-argument GetUser, so the user comes from the user-management
        /// singleton and is converted before it is wrapped.
        /// </summary>
        public static Mitarbeiter GetMitarbeiter(ulong mitarbeiterId)
        {
            return new Mitarbeiter(AbsenceManagementConversions.ToZeiterfassungUser(GetUser(mitarbeiterId)));
        }

        /// <summary>
        /// This and the following flag getters read the cached settings object, so they return the
        /// stored values as of the first load into the cache.
        /// </summary>
        public static bool IsJugendlicher(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.Jugendlicher;
        }

        public static bool IsMutter(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.Mutter;
        }

        public static bool IsSozialversicherungspflichtig(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.Sozialversicherungspflicht;
        }

        public static DateTimeOffset GetLetzteNachtlichePruefung(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.LetzteLangfristigePruefung;
        }

        public static bool IsMindestlohnpflichtig(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            return me.Mindestlohnpflicht;

        }

        /// <summary>
        /// True only with active tracking and a start at or before the given moment; a missing
        /// start date gives false, unlike the overload below, which reads the flag alone.
        /// </summary>
        public static bool IsZeiterfassungAktiv(ulong mitarbeiterId, DateTimeOffset tag)
        {
            bool result = false;

            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            bool aktiv = me.ZeiterfassungAktiv;
            DateTimeOffset? aktivSeit = me.ZeiterfassungAktivSeit;

            if (aktiv && aktivSeit != null && aktivSeit <= tag)
            {
                result = true;
            }
            return result;
        }

        public static bool IsZeiterfassungAktiv(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            bool result = me.ZeiterfassungAktiv;

            return result;
        }

        /// <summary>
        /// Returns the start after the clamping to the global start done in
        /// GetMitarbeiterEinstellungen, or null when none is stored.
        /// </summary>
        public static DateTimeOffset? GetZeiterfassungAktivSeit(ulong mitarbeiterId)
        {

            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            DateTimeOffset? result = me.ZeiterfassungAktivSeit;

            return result;
        }

        public static int GetRuestzeitDesMitarbeiters(ulong mitarbeiterId)
        {
            MitarbeiterEinstellungen me = GetMitarbeiterEinstellungen(mitarbeiterId);
            int result = me.Ruestzeit;

            return result;
        }


        /// <summary>
        /// Reloads the department's members from the database. With mitEinstellungen set, only
        /// members with active tracking stay and get their cached settings attached; otherwise
        /// every member stays and no settings are attached. The reloaded department object is
        /// returned with its member list replaced.
        /// </summary>
        public static Abteilung MitarbeiterNachladen(Abteilung abteilung, bool mitEinstellungen = true, int appVisible = 1)
        {
            abteilung = MitarbeiterDB.Nachladen(abteilung, appVisible);

            List<Mitarbeiter> erlaubteMitarbeiter = new List<Mitarbeiter>();

            foreach (Mitarbeiter mitarbeiterDaten in abteilung.Mitarbeiter)
            {

                if (mitEinstellungen)
                {
                    MitarbeiterEinstellungen Mein2 = GetMitarbeiterEinstellungen(mitarbeiterDaten.ID);
                    if (Mein2.ZeiterfassungAktiv)
                    {
                        mitarbeiterDaten.Einstellungen = Mein2;
                        erlaubteMitarbeiter.Add(mitarbeiterDaten);
                    }
                }
                else
                {
                    erlaubteMitarbeiter.Add(mitarbeiterDaten);
                }
            }
            abteilung.Mitarbeiter = erlaubteMitarbeiter;

            return abteilung;
        }

        public static Mitarbeiter ErmittleAktuellEingeloggtenMitarbeiter()
        {
            return LoginDB.ErmittleEingeloggtenMitarbeiter();
        }

        public static List<Mitarbeiter> ErmittleMitarbeiter()
        {
            return MitarbeiterDB.ErmittleMitarbeiter();
        }

        public static List<Artikel> ErmittleMitarbeiterNichtZugeordneteTypen(Data.Mitarbeiter mitarbeiter)
        {
            return MitarbeiterDB.ErmittleMitarbeiterNichtZugeordneteTypen(mitarbeiter);
        }

        public static List<Artikel> ErmittleMitarbeiterZugeordneteTypen(Data.Mitarbeiter mitarbeiter)
        {
            return MitarbeiterDB.ErmittleMitarbeiterZugeordneteTypen(mitarbeiter);
        }

        /// <summary>
        /// Both visible-user lists use the same calendar user query and differ only in its first
        /// argument, false here and true below; each user is converted through LoginDB.
        /// </summary>
        public static List<Zeiterfassung.Data.User> GetVisibleUsers()
        {
            return SingletoneUM4.Instance.am.GetUserListForCalendar(false, 1).ConvertAll<Zeiterfassung.Data.User>(usr => LoginDB.GetZeiterfassungUser(usr));
        }

        public static List<Zeiterfassung.Data.User> GetVisibleUsersAndAliases()
        {
            return SingletoneUM4.Instance.am.GetUserListForCalendar(true, 1).ConvertAll<Zeiterfassung.Data.User>(usr => LoginDB.GetZeiterfassungUser(usr));
        }

        public static bool HatBerechtigung(string berechtigung)
        {
            return SingletoneUM4.Instance.am.HatBerechtigung(berechtigung);
        }
        public static List<AuthorisationVM> GetAuthorisationExtraList()
        {
            return MitarbeiterDB.GetAuthorisationExtraList();
        }
        /// <summary>
        /// Marks each extra authorisation with the user's stored value and returns only the allowed
        /// ones. List.Find returns a default pair with false when no key matches, so authorisations
        /// absent for the user stay disallowed. Allowed is written on the objects returned by
        /// GetAuthorisationExtraList.
        /// </summary>
        public static List<AuthorisationVM> GetUserAuthorisationExtra(ulong userId)
        {
            List<AuthorisationVM> ret = new List<AuthorisationVM>();
            List<AuthorisationVM> allAuths = GetAuthorisationExtraList();
            List<KeyValuePair<string, bool>> forUserAvailAuth = MitarbeiterDB.GetUserHasAuthorization(userId);
            foreach (AuthorisationVM auth in allAuths)
            {
                auth.Allowed = forUserAvailAuth.Find(a => a.Key == auth.ID).Value;
                if (auth.Allowed)
                    ret.Add(auth);
            }
            return ret;
        }
        /// <summary>
        /// The overload with an ID reads that user's setting; the overload without one leaves the
        /// choice of user to the database layer, and the two setters below follow the same pattern.
        /// </summary>
        public static string GetUserSettings(ulong userID, UserSettingsEnum setting)
        {
            return MitarbeiterDB.GetUserSettings(userID, setting);
        }
        public static string GetUserSettings(UserSettingsEnum setting)
        {
            return MitarbeiterDB.GetUserSettings(setting);
        }

        public static void SetUserSettings(ulong id, string key, string value)
        {
            MitarbeiterDB.SetUserSettings(id, key, value);
        }
        public static void SetUserSettings(string key, string value)
        {
            MitarbeiterDB.SetUserSettings(key, value);
        }

        /// <summary>
        /// Delegates to GlobalCache, which holds the short-pause thresholds read through
        /// GlobalCache.Instance.kurzPausen in ErmittleTagesdaten.
        /// </summary>
        public static void DeleteKurzPausenCache()
        {
            GlobalCache.Instance.DeleteKurzPausenCache();
        }
    }
}
