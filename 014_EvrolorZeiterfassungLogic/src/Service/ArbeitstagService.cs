/*
 * Builds per-day time-tracking data for a user and checks each day for booking problems.
 * GetWorkDayDataForTimeInterval, and its lighter ShortTerm variant, turn a date range into
 * TimeTableDay objects holding target work time, calendar entries, holidays and stamps.
 * VerifyDayData and VerifyDayDataShortTerm then inspect one such day, and ErmittleKritischeFehler
 * runs VerifyDayData over a whole month to decide whether it may be closed. For shifts that cross
 * midnight, the two GetDayZeitstempels methods pull the matching Kommen or Gehen from the
 * neighbouring day out of a time-sorted period list, and IsGehenInMaxArtbeitZeit grades the span
 * against the global maximum working time plus pauses. Pause handling goes through getPausendauer,
 * which picks the automatic pause-deduction method from employee, department or global settings
 * and hands off to one of two calculators.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.AbsenceManagement;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Common.Core.Zeiterfassung;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Database;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class ArbeitstagService
    {
        /// <summary>
        /// Overwritten at the start of every VerifyDayData call and read only inside it, so it
        /// holds the settings of the user whose day was checked most recently; being static, it is
        /// shared by all callers.
        /// </summary>
        public static MitarbeiterEinstellungen mitarbeiterEinstellungen = null;

        /// <summary>
        /// Get all daydata of a timeperiod between the day of the startDate (00:00 included) and the day of the endDate (23:59 included)
        /// </summary>
        /// <param name="user"> the owner of the data </param>
        /// <param name="startDate"> The start of the period INCLUDED WHOLE DAY SEE ABOVE</param>
        /// <param name="endDate"> The end of the period INCLUDED WHOLE DAY SEE ABOVE</param>
        /// <param name="kuerzenAufZEAktivierungszeit"> Bool to enable shortening of the date range by the users zeiterfassungAktivSeit date </param>
        /// <returns>Returns a list of TimeTableDays in the given time interval, order by date ascending (INCLUDES ALSO WhOLE DAY OF ENDDATE WHICH MEANS ALSO FUTURE DAYS OF CURRENT DAY). </returns>
        public static List<TimeTableDay> GetWorkDayDataForTimeInterval(User user, DateTimeOffset startDate, DateTimeOffset endDate, bool kuerzenAufZEAktivierungszeit, bool isCheckStatus = false)
        {
            // An inverted range is not an error here: it is logged and yields an empty list,
            // unlike the ShortTerm variant, which throws.
            if (startDate.Ticks >  endDate.Ticks)
            {
                AppLogManager.Info("Start date has to be before or the same as end date!");
                return new List<TimeTableDay>();
            }

            //shortening to ZEAktivierungszeit
            var mitEinst = MitarbeiterService.GetMitarbeiterEinstellungen((ulong)user.ID);
            // Loaded once and reused below for the setup time and for skipping days before time
            // tracking was activated.
            var zeAktSeit = mitEinst.ZeiterfassungAktivSeit;

            // The range is shortened to whichever is later, the activation instant or the user's
            // entry date, and only when the caller asks for it and an activation instant exists.
            if (kuerzenAufZEAktivierungszeit && zeAktSeit != null)
            {
                var zeAktSeitDateTime = zeAktSeit.Value.DateTime;
                DateTime? entryDate = user.EntryDate;
                DateTimeOffset useForShortening = zeAktSeit.Value;

                if (entryDate != null)
                {
                    // Entry dates before year 1900 are raised to the start of 1900 before the
                    // DateTimeOffset is built, so placeholder values from storage never become the
                    // shortening point.
                    if (entryDate.Value.Year < 1900)
                    {
                        entryDate = new DateTime(1900, 1, 1);
                    }

                    // The DateTimeOffset constructor takes the DateTime's kind into account: a
                    // local or unspecified value gets the local offset, and a UTC one gets offset
                    // zero.
                    var entryDateTimeOffset = new DateTimeOffset(entryDate.Value);

                    if (entryDateTimeOffset > zeAktSeit.Value)
                    {
                        useForShortening = entryDateTimeOffset;
                    }
                }

                // Compares calendar days only: a range whose last day lies before the shortening
                // day yields nothing, while one that merely starts earlier gets its start moved.
                // The new start is the full shortening instant, time of day included, which the
                // range helper then starts from.
                if (endDate.Date < useForShortening.Date)
                {
                    return new List<TimeTableDay>();
                }
                else if (startDate.Date < useForShortening.Date)
                {
                    startDate = useForShortening;
                }
            }

            // One DateTimeOffset per calendar day from start to end, both ends included; the loop
            // below builds exactly one TimeTableDay per entry unless it is skipped.
            var dates = DateTimeUtil.GetRangeDateTimeOffsetsBetweenIncl(startDate, endDate);

            //get time period holidays for zeiterfassung
            var absenceUser = SingletoneUM4.Instance.am.GetUser((ulong) user.ID, false, false, true);

            var mitarbeiter = new Mitarbeiter(absenceUser);

            // Setup time from the settings, in minutes; it is copied into every day as SetUpTime.
            var ruestzeitMinutes = TimeSpan.FromMinutes(mitEinst.Ruestzeit);
            var holidays = SingletoneUM4.Instance.am.GetHolidayListOfUser(absenceUser);
            // Stamps for the whole range are loaded once here and split by day inside the loop,
            // which avoids one query per day.
            var stamps = ZeitstempelService.GetTimeStampsInDayRange(user, startDate, endDate).ToList();

            // In status-check mode an open Kommen from before the range is pulled in: the last
            // stamp, fetched with a cutoff one day back, is inserted at the front if it is a
            // check-in start younger than 20 hours. Example: a Kommen made 18 hours ago with no
            // Gehen yet is inserted; one made 21 hours ago is not.
            if (isCheckStatus)
            {
                var lastStamp = SingletonBusinessFacade.Instance.GetLastStampOfUser(user.ID, DateTimeOffset.Now.AddDays(-1));
                if (lastStamp != null && lastStamp.IsCheckInOut && lastStamp.IsStart)
                {
                    if (lastStamp.TimeStamp.AddHours(20) > DateTimeOffset.Now)
                    {
                        stamps.Insert(0, lastStamp);
                    }
                }
            }

            List<TimeTableDay> retList = new List<TimeTableDay>();

            var holidaysList = SingletoneUM4.Instance.am.GetHolidayListOfUser(absenceUser);

            // Only completed calendar entries of the user in the range are kept; they serve both
            // for the holiday factor below and for the day's CalendarEntries list.
            var allMyCalendarEntriesDone = SingletoneUM4.Instance.am.GetCalendarEntriesOfUsers(
                new List<AbsenceUser>() { absenceUser },
                startDate.DateTime,
                endDate.DateTime,
                true,
                true,
                true,
                false,
                false).Where(c => c.IsCompleted).ToList();
            //the timeline
            foreach (DateTimeOffset dt in dates)
            {
                // Days before the activation day are skipped only while time tracking is active;
                // with it inactive every day of the range is built.
                if (mitEinst.ZeiterfassungAktiv)
                {
                    if (mitEinst.ZeiterfassungAktivSeit.HasValue)
                    {
                        if (dt.Date < mitEinst.ZeiterfassungAktivSeit.Value.Date)
                        {
                            continue;
                        }
                    }
                }
                // Starts as the user's full holiday list for each day and may be replaced by an
                // empty list further down.
                var tempHolidays = holidays;

                //find out how much the tag should be worth
                var worktime = MitarbeiterService.GetWorkTimeOnDay(dt.DateTime, mitarbeiter);
                decimal pw = 0;

                var referenzTagAnfang = dt.DateTime;
                // Entries are matched against the day's start instant, so only entries running at
                // that moment count for the holiday factor; those are then split into non-absence
                // and absence entries.
                var entriesOfReferenzTag = allMyCalendarEntriesDone.FindAll(e => e.EntryStart <= referenzTagAnfang && e.EntryEnd >= referenzTagAnfang).ToList();
                var entriesNotHoliday = entriesOfReferenzTag.Where(ce => !ce.Type.IsAbsence && ce.IsCompleted);

                var entriesOfReferenzTageHolidays = entriesOfReferenzTag.Where(ce => ce.Type.IsAbsence && ce.IsCompleted);

                // When a work time is defined it is passed through the holiday multiplication
                // factor, and the returned TimeSpan's minutes replace it. The first shift decides
                // whether holidays take precedence; with no shifts, precedence is assumed.
                if (worktime.Worktime.HasValue)
                {
                    pw = worktime.Worktime.Value;
                    if(worktime.Schichten.Count > 0)
                    {
                        var multFeiertage = ArbeitszeitUtil.MultiplikationsfaktorFeiertage(
                            worktime.Schichten[0].VorrangFeiertage,
                            holidaysList, pw, referenzTagAnfang, entriesNotHoliday, entriesOfReferenzTageHolidays);

                        pw = Convert.ToDecimal(multFeiertage.TotalMinutes);

                    } else
                    {
                        pw = Convert.ToDecimal(ArbeitszeitUtil.MultiplikationsfaktorFeiertage(true,
                            holidaysList, pw, referenzTagAnfang, entriesNotHoliday, entriesOfReferenzTageHolidays).TotalMinutes);

                    }



                }
                else if (mitarbeiter.IstHistorischeArbeitszeitAktiv)
                {
                    // Falls back to the working-time definition valid on this date, converted to
                    // minutes.
                    pw = ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(mitarbeiter.ID, dt.DateTime).BerechnetTimeInMinuten();
                }
                else
                {
                    // Last resort: the absence user's fixed minutes for the weekday.
                    pw = absenceUser.WorkTimeOnDay(dt.DayOfWeek);
                }

                // pw is in minutes, so a pw of 480 gives a WeekRuleWorkTime of eight hours.
                TimeTableDay toAdd = new TimeTableDay()
                {
                    Date = dt,
                    User = user,
                    WeekRuleWorkTime = TimeSpan.FromMinutes((double)pw),
                };

                // Unlike the holiday-factor lookup above, entries here match by calendar day, so
                // an entry touching the day at any time is listed.
                var dayCalendarEntries = allMyCalendarEntriesDone
                    .Where(ce => ce.EntryStart.Date  <= dt.Date && ce.EntryEnd.Date >= dt.Date).ToList();

                toAdd.CalendarEntries.AddRange(
                    dayCalendarEntries.Select(ce => ce.ToZeiterfassungEvent()));

                //holidays auf false setzen, falls arbeitszeit über vorrangfeiertage berechnet wird

                if (worktime.Worktime.HasValue && worktime.Schichten.Count == 1)
                {
                    if (!worktime.Schichten[0].VorrangFeiertage)
                    {
                        tempHolidays = new List<CalendarDate>();
                    }
                }

                // A holiday belongs to the day when its date in the day's year equals the day's
                // date; its VacationSubtractionValue becomes the multiplier.
                toAdd.Holidays.AddRange(
                    tempHolidays.Where(hd => hd.GetHolidayValue(dt.Year) == dt.Date)
                    .Select(hd => new TimeTableHoliday() { Name = hd.Name, Multiplier = (double)hd.VacationSubtractionValue }));

                // In status-check mode every day receives all loaded stamps, including the
                // inserted open Kommen, so the check sees the whole open period; otherwise each
                // day gets only the stamps of its own date.
                if (isCheckStatus)
                {
                    toAdd.TimeStamps.AddRange(stamps);
                }
                else
                {
                    toAdd.TimeStamps.AddRange(stamps.Where(st => st.TimeStamp.Date == dt.Date));
                }

                toAdd.SetUpTime = ruestzeitMinutes;
                retList.Add(toAdd);
            }

            retList.OrderBy(ttd => ttd.Date);

            return retList;
        }

        /// <summary>
        /// Get all daydata of a timeperiod between the day of the startDate (00:00 included) and the day of the endDate (23:59 included)
        /// </summary>
        /// <param name="user"> the owner of the data </param>
        /// <param name="startDate"> The start of the period INCLUDED WHOLE DAY SEE ABOVE</param>
        /// <param name="endDate"> The end of the period INCLUDED WHOLE DAY SEE ABOVE</param>
        /// <param name="kuerzenAufZEAktivierungszeit"> Bool to enable shortening of the date range by the users zeiterfassungAktivSeit date </param>
        /// <returns>Returns a list of TimeTableDays in the given time interval, order by date ascending (INCLUDES ALSO WhOLE DAY OF ENDDATE WHICH MEANS ALSO FUTURE DAYS OF CURRENT DAY). </returns>
        public static IEnumerable<TimeTableDay> GetWorkDayDataForTimeIntervalShortTerm(User user, DateTimeOffset startDate, DateTimeOffset endDate, bool kuerzenAufZEAktivierungszeit)
        {
            // Unlike the full variant, an inverted range is logged as an error and throws
            // ArgumentException.
            if (startDate.Ticks > endDate.Ticks)
            {
                AppLogManager.Error("Start date has to be before or the same as end date!");
                throw new ArgumentException("Start date has to be before or the same as end date!");
            }

            //shortening to ZEAktivierungszeit
            var mitEinst = MitarbeiterService.GetMitarbeiterEinstellungen((ulong)user.ID);
            // Shortening works as in GetWorkDayDataForTimeInterval, with two differences: the
            // entry date is not clamped to 1900, and full instants are compared rather than
            // calendar days.
            var zeAktSeit = mitEinst.ZeiterfassungAktivSeit;

            if (kuerzenAufZEAktivierungszeit && zeAktSeit != null)
            {
                var zeAktSeitDateTime = zeAktSeit.Value.DateTime;
                var entryDate = user.EntryDate;
                DateTimeOffset useForShortening = zeAktSeit.Value;

                if (entryDate != null)
                {
                    var entryDateTimeOffset = new DateTimeOffset(entryDate.Value);

                    if (entryDateTimeOffset > zeAktSeit.Value)
                    {
                        useForShortening = entryDateTimeOffset;
                    }
                }

                // Because instants are compared, an end on the shortening day but earlier in the
                // day than the shortening instant also returns an empty sequence.
                if (endDate < useForShortening)
                {
                    return Enumerable.Empty<TimeTableDay>();
                }
                else if (startDate < useForShortening)
                {
                    startDate = useForShortening;
                }
            }

            var dates = DateTimeUtil.GetRangeDateTimeOffsetsBetweenIncl(startDate, endDate);

            // Same absence-user lookup as the full variant, but without the holiday factor, the
            // historical clamp or the status-check insertion, so it does less work per call.
            var absenceUser = SingletoneUM4.Instance.am.GetUser((ulong)user.ID, false, false, true);
            var ruestzeitMinutes = TimeSpan.FromMinutes(MitarbeiterService.GetMitarbeiterEinstellungen((ulong)user.ID).Ruestzeit);
            // Completed calculation entries from the start day's midnight to one second before
            // midnight after the end day, i.e. whole days; the query is lazy and is re-evaluated
            // for each day in the loop.
            var absenceEntriesAll = SingletoneUM4.Instance.am.GetCalculationEntriesOfUser(absenceUser, startDate.Date, endDate.Date.AddDays(1).AddSeconds(-1), false, true, true).Where(ce => ce.IsCompleted);
            var holidays = SingletoneUM4.Instance.am.GetHolidayListOfUser(absenceUser);
            // Stamps are fetched by time range, not by whole days, and filtered per day by date
            // below.
            var stamps = ZeitstempelService.GetTimeStampsInTimeRange(user, startDate, endDate);

            List<TimeTableDay> retList = new List<TimeTableDay>();

            //the timeline
            foreach (DateTimeOffset dt in dates)
            {
                if (mitEinst.ZeiterfassungAktiv)
                {
                    if (mitEinst.ZeiterfassungAktivSeit.HasValue)
                    {
                        // Compares the day's instant with the activation instant, so the
                        // activation day itself is skipped when activation happened later in the
                        // day than dt.
                        if (dt < mitEinst.ZeiterfassungAktivSeit.Value)
                        {
                            continue;
                        }
                    }
                }

                //holidays auf false setzen, falls arbeitszeit über vorrangfeiertage berechnet wird
                var tempHolidays = holidays;

                //find out how much the tag should be worth
                var mitarbeiter = new Mitarbeiter(absenceUser);
                // A fresh Mitarbeiter is built per day from the same absence user; the work-time
                // lookup then follows the same three-source order as the full variant, without the
                // holiday factor.
                var worktime = MitarbeiterService.GetWorkTimeOnDay(dt.DateTime, mitarbeiter);
                decimal pw = 0;

                if (worktime.Worktime.HasValue)
                {
                    pw = worktime.Worktime.Value;
                }
                else if (mitarbeiter.IstHistorischeArbeitszeitAktiv)
                {
                    pw = ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(absenceUser.ID, dt.DateTime).BerechnetTimeInMinuten();
                }
                else
                {
                    pw = absenceUser.WorkTimeOnDay(dt.DayOfWeek);
                }

                TimeTableDay toAdd = new TimeTableDay()
                {
                    Date = dt,
                    User = user,
                    WeekRuleWorkTime = TimeSpan.FromMinutes((double)pw)
                };

                toAdd.CalendarEntries.AddRange(
                    absenceEntriesAll.Where(ce => ce.EntryStart.Date <= dt.Date && ce.EntryEnd.Date >= dt.Date)
                    .Select(ce => ce.ToZeiterfassungEvent()));

                // Same holiday rule as the full variant: exactly one shift without holiday
                // precedence clears the day's holidays.
                if (worktime.Worktime.HasValue)
                {
                    if (worktime.Schichten.Count == 1)
                    {
                        if (!worktime.Schichten[0].VorrangFeiertage)
                        {
                            tempHolidays = new List<CalendarDate>();
                        }
                    }
                }

                toAdd.Holidays.AddRange(
                    tempHolidays.Where(hd => hd.GetHolidayValue(dt.Year) == dt.Date)
                    .Select(hd => new TimeTableHoliday() { Name = hd.Name, Multiplier = (double)hd.VacationSubtractionValue }));


                toAdd.TimeStamps.AddRange(stamps.Where(st => st.TimeStamp.Date == dt.Date));
                toAdd.SetUpTime = ruestzeitMinutes;

                retList.Add(toAdd);

            }

            retList.OrderBy(ttd => ttd.Date);

            return retList;
        }

        /// <summary>
        /// Ermittelt den Tagessaldo (vgl. Ist-Arbeitszeit) aller Zeitstempel eines Mitarbeiters auf dem gegebenen Tag. Wird ein TimeStamp 
        /// (Buchung für das Projekt/Kunde: Büroarbeit für die Tätigkeit: Nicht definiert) nicht den üblichen Kunden, etc. zugeordnet, da z.B. 
        /// auf ein Projekt vergessen wird, so wird die Tätigkeit ebenfalls nicht angegeben (Also Büroarbeit, nicht definiert) und die Zeit 
        /// effektiv also nicht erfasst.
        /// Zusätzlich Pausenberechnungen etc. gewährleisten, dass die Arbeitszeit nicht doppelt ermittelt wird!
        /// </summary>
        /// <param name="userId">Mitarbeiter, für den die Arbeitszeit ermittelt werden soll</param>
        /// <param name="tag">Tag, an dem die Arbeitszeit ermittelt werden soll</param>
        /// <param name="ZeitstempelsInPeriod">OPTIONAL ZEITSTEMPEL LISTE</param>
        /// <returns></returns>
        public static TimeSpan GetIstArbeitZeit(ulong userId, DateTime tag, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod)
        {
            // Actual working time of one day, built by turning the day's stamps into bookings and
            // summing the durations of bookings with time type 0. Bookings of other types, such as
            // pauses, are left out.
            TimeSpan istArbeitZeit = new TimeSpan();

            //all timestamps on the day
            var withAutoWorkStampstoAccount = false;
            List<ZeiterfassungZeitstempel> stampsToAccount = null;
            // The flag variable is passed both as the ref output and as withAutoPausen, so the
            // stamps are collected without automatic pauses. No stamps are excluded, and with a
            // null period list the lookup goes to the database by user.
            var t = ArbeitstagService.GetDayZeitstempelsFromPeriodOrFromDB(tag, ref withAutoWorkStampstoAccount, stampsToAccount, userId, ZeitstempelsInPeriod, withAutoWorkStampstoAccount);

            List<Zeitbuchung> timeStamps = new List<Zeitbuchung>();

            // Fills timeStamps from the raw stamps; only the bookings produced here are summed,
            // not the raw stamps.
            ZeitstempelService.ErmittleZeitbuchungenAusZeitstempeln(ref timeStamps, t, userId);

            //count the busy time not the pauses
            foreach (var stamp in timeStamps)
            {
                if (stamp.zeittyp.Id == 0)
                {
                    istArbeitZeit += stamp.dauer;
                }
            }

            return istArbeitZeit;
        }

        /// <summary>
        /// Returns how long a presence ending at endZeitpunkt may last: the global maximum working
        /// time plus the pauses inside the window before it. The method calls itself once: the
        /// inner call (isDone true) measures pauses in a window of the plain maximum, and the outer
        /// call widens the window to that result and measures again. Example: maximum 10 h; 45 min
        /// of pauses in the last 10 h give 10:45; pauses in the last 10:45 total 60 min, so the
        /// result is 11:00.
        /// </summary>
        public static TimeSpan GetMaxArtbeitZeitOhnePausen(long userId, DateTimeOffset endZeitpunkt, List<ZeiterfassungZeitstempel> zeitstempelsInPeriod = null, bool isDone = false)
        {
            var maxTimeOverRun = GlobalCache.Instance.GlobaleEinstellungen.GetMaxArtbeitZeit();
            var startZeitpunkt = endZeitpunkt - maxTimeOverRun;

            if (!isDone)
            {
                isDone = true;
                maxTimeOverRun = ArbeitstagService.GetMaxArtbeitZeitOhnePausen(userId, endZeitpunkt, zeitstempelsInPeriod, isDone);
            }

            // The outer call's window is the inner result, the inner call's window the plain
            // maximum.
            startZeitpunkt = endZeitpunkt - maxTimeOverRun;

            //Pausen während Erfassung des Tages raussuchen
            List<ZeiterfassungZeitstempel> tAllPausenOfPeriod;
            if (zeitstempelsInPeriod == null)
            {
                // Without a supplied list the pause stamps come from the database; with one,
                // pauses are stamps of type 1 inside the window, sorted by time.
                tAllPausenOfPeriod = TimeStampDB.GetPauseTimeStampsInTimeRange(userId, startZeitpunkt, endZeitpunkt);
            }
            else
            {
                tAllPausenOfPeriod = zeitstempelsInPeriod.FindAll(z => z.TimeTableTypeId == 1 && z.TimeStamp >= startZeitpunkt  && z.TimeStamp <= endZeitpunkt).OrderBy(p => p.TimeStamp).ToList();
            }

            TimeSpan erfassungskorrekturDauer = new TimeSpan();
            // Sums the pause bookings; erfassungskorrekturDauer receives a correction duration
            // used as the recorded pause input to getPausendauer.
            TimeSpan pausenDauer = ZeitstempelService.GetPauseDauertVonBuchnungen(tAllPausenOfPeriod, ref erfassungskorrekturDauer);
            
            // Since the window is exactly maxTimeOverRun long, this holds only when the recorded
            // pauses are under 61 minutes; only then is the automatic pause deduction computed,
            // and its result replaces pausenDauer.
            if (endZeitpunkt - startZeitpunkt > maxTimeOverRun + pausenDauer - TimeSpan.FromMinutes(61))
            {
                // Actual working time of the window's start day, used to select the
                // pause-deduction rule.
                var istArbeitZeit = ArbeitstagService.GetIstArbeitZeit((ulong)userId, startZeitpunkt.Date, zeitstempelsInPeriod);

                PausenabzugDefinition paDef = EinstellungenService.ErmittleDauerAutoPausenabzug((ulong)userId, startZeitpunkt.Date, istArbeitZeit);
                if (paDef != null)
                {
                    TimeSpan? DauerAutomatischerPausenabzug = null;
                    double t = 0;
                    pausenDauer = ArbeitstagService.getPausendauer(ref DauerAutomatischerPausenabzug, pausenDauer, erfassungskorrekturDauer, paDef, istArbeitZeit, ref t, (ulong)userId);
                }
            }

            // Result is the maximum working time plus pauses, i.e. how long a presence may last
            // before it counts as over the limit. The pauses of the widened window already hold
            // those of the first pass, so they are added to the plain maximum.
            return GlobalCache.Instance.GlobaleEinstellungen.GetMaxArtbeitZeit() + pausenDauer;
        }


        /// <summary>
        /// Stores the over-maximum flag of one stamp; null is passed through to the database layer.
        /// </summary>
        public static void SetMehrArbeit(long timeStampId, bool? isMehrArtbeit)
        {
            ArbeitstagDB.SetMehrArbeit(timeStampId, isMehrArtbeit);
        }

        /// <summary>
        /// Grades a Kommen-to-Gehen span against the global maximum working time plus pauses.
        /// Green: within the maximum plus pauses plus one second. Red: longer than
        /// NotPossibleArtbeitZeit. Otherwise BlueMemo if either stamp is already flagged as over
        /// the maximum, else Blue. Example: maximum 10 h, pauses 30 min: a 10:20 span is Green, an
        /// 11:00 span is Blue unless it exceeds NotPossibleArtbeitZeit.
        /// </summary>
        public static ArbeitZeitTyp IsGehenInMaxArtbeitZeit(object kommen, object gehen, List<ZeiterfassungZeitstempel> buchungen, long userId, bool withAutoPausen = true)
        {
            DateTimeOffset kommenTime;
            DateTimeOffset gehenTime;

            List<ZeiterfassungZeitstempel> ListOfZeitstempels = null;
            TimeSpan deskorrekturZeit = new TimeSpan();
            var MaxArtbeitZeit = GlobalCache.Instance.GlobaleEinstellungen.GetMaxArtbeitZeit();
            bool? KommenIsMehrArbeit = null;

            // The type must match exactly, so a subclass of these two types, like any other
            // object, falls back to the current time; kommen and gehen must not be null, since
            // GetType is called on them.
            if (kommen.GetType() == typeof(TimeTableEntry))
            {
                kommenTime = (kommen as TimeTableEntry).TimeStamp;
                if ((kommen as TimeTableEntry).IsMehrMaxArtbeitZeit == true)
                {
                    KommenIsMehrArbeit = true;
                }
            }
            else if (kommen.GetType() == typeof(ZeiterfassungZeitstempel))
            {
                kommenTime = (kommen as ZeiterfassungZeitstempel).TimeStamp;
                if ((kommen as ZeiterfassungZeitstempel).IsMehrMaxArtbeitZeit == true)
                {
                    KommenIsMehrArbeit = true;
                }
            }
            else
            {
                //Default auf Jetzt!
                kommenTime = DateTimeOffset.Now;
            }

            if (gehen.GetType() == typeof(TimeTableEntry))
            {
                gehenTime = (gehen as TimeTableEntry).TimeStamp;
                // Despite its name, KommenIsMehrArbeit is also set when the Gehen stamp carries
                // the over-maximum flag.
                if ((gehen as TimeTableEntry).IsMehrMaxArtbeitZeit == true)
                {
                    KommenIsMehrArbeit = true;
                }
            }
            else if (gehen.GetType() == typeof(ZeiterfassungZeitstempel))
            {
                gehenTime = (gehen as ZeiterfassungZeitstempel).TimeStamp;
                if ((gehen as ZeiterfassungZeitstempel).IsMehrMaxArtbeitZeit == true)
                {
                    KommenIsMehrArbeit = true;
                }
            }
            else
            {
                //Default auf Jetzt!
                gehenTime = DateTimeOffset.Now;
            }
            


            TimeSpan pausenDauer;

            // Pauses are stamps of type 1 between Kommen and Gehen, inclusive, taken from the
            // supplied list or else from the database.
            if(buchungen != null)
            {
                ListOfZeitstempels = buchungen.FindAll(z => z.TimeTableTypeId == 1 && z.TimeStamp >= kommenTime && z.TimeStamp <= gehenTime);
            }
            else
            {
                ListOfZeitstempels = TimeStampDB.GetPauseTimeStampsInTimeRange(userId, kommenTime, gehenTime);
            }
            
            pausenDauer = ZeitstempelService.GetPauseDauertVonBuchnungen(ListOfZeitstempels, ref deskorrekturZeit);

            // Automatic pauses are only considered when the span comes within 61 minutes of the
            // maximum plus recorded pauses; shorter spans keep the recorded pauses.
            if (gehenTime - kommenTime > MaxArtbeitZeit + pausenDauer - TimeSpan.FromMinutes(61))
            {
                //automatische Pausen ermitteln
                if (withAutoPausen)
                {
                    // The working time of the Kommen's day selects the pause-deduction rule.
                    var istArbeitZeit = ArbeitstagService.GetIstArbeitZeit((ulong)userId, kommenTime.Date, buchungen);

                    PausenabzugDefinition paDef = EinstellungenService.ErmittleDauerAutoPausenabzug((ulong)userId, kommenTime.Date, istArbeitZeit);
                    if (paDef != null)
                    {
                        TimeSpan? DauerAutomatischerPausenabzug = null;
                        double t = 0;
                        TimeSpan pausenzeitErgebnis = ArbeitstagService.getPausendauer(ref DauerAutomatischerPausenabzug, pausenDauer, deskorrekturZeit, paDef, istArbeitZeit, ref t, (ulong)userId);
                        // Only a larger computed pause is taken, so automatic deduction can widen
                        // the allowance but never shrink it below the recorded pauses.
                        if (pausenDauer < pausenzeitErgebnis)
                        {
                            pausenDauer = pausenzeitErgebnis;
                        }
                    }
                }
            }

            // The extra second absorbs rounding, so a span exactly at the limit stays Green.
            if (gehenTime - kommenTime <= MaxArtbeitZeit + pausenDauer + TimeSpan.FromSeconds(1))
            {
                return ArbeitZeitTyp.Green;
            }
            else if (gehenTime - kommenTime > GlobalCache.Instance.GlobaleEinstellungen.NotPossibleArtbeitZeit)
            {
                return ArbeitZeitTyp.Red;
            }
            else
            {

                if (KommenIsMehrArbeit == true)
                {
                    return ArbeitZeitTyp.BlueMemo;
                }
                else
                {
                    return ArbeitZeitTyp.Blue;
                }
            }
        }

		/// <summary>
		/// Mirror of GetDayZeitstempelsFromPeriodOrFromDB for a day starting with a Gehen: looks
		/// back up to one day for the Kommen and pulls in the previous day's stamps after it.
		/// With no period list there is nothing to look back in, and it returns null.
		/// </summary>
		public static List<ZeiterfassungZeitstempel> GetDayZeitstempelsFromPeriodOrFromDBForGehen(
			DateTime referenzTagAnfang,
			ref bool isMehrArbeitsZeit,
			List<ZeiterfassungZeitstempel> lastTagStempel,
			ulong? userId,
			List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod,
			bool withAutoPausen = true
			)
		{
			// The day window runs from midnight to end of day with no one-second shift; with no
			// period list there is nothing to look back in, and null is returned.
			List<ZeiterfassungZeitstempel> tAllWorkTimestamps = null;
			if (ZeitstempelsInPeriod == null)
				return null;

			var offset = DateTimeUtil.GetOffsetLocalTimezone(referenzTagAnfang);

			DateTimeOffset anfangDesTages =
                new DateTimeOffset(DateTimeUtil.GetStartOfDay(referenzTagAnfang), offset);

			DateTimeOffset endeDesTages =
                new DateTimeOffset(DateTimeUtil.GetEndOfDay(referenzTagAnfang), offset);

			// Stamps already handled on the previous day, matched by Id, are left out of the day's
			// list.
			if (lastTagStempel == null)
			{
				tAllWorkTimestamps = ZeitstempelsInPeriod.FindAll(c =>
                    c.TimeStamp >= anfangDesTages &&
                    c.TimeStamp <= endeDesTages);
			}
			else
			{
				tAllWorkTimestamps = ZeitstempelsInPeriod.FindAll(c =>
                    c.TimeStamp >= anfangDesTages &&
                    c.TimeStamp <= endeDesTages &&
                    !lastTagStempel.Any(s => s.Id == c.Id));
			}

			bool okStampsAvaiable = false;
			bool goingFound = false;
			DateTimeOffset? kommenZeit = null;

            // goingFound marks whether the day has a plain Gehen: not a start, with project,
            // customer and type all 0.
            foreach (var sta in tAllWorkTimestamps)
            {
                if (!sta.IstStart &&
                    sta.ProjektId == 0 &&
                    sta.KundeId == 0 &&
                    sta.TimeTableTypeId == 0)
                {
                    goingFound = true;
                }
            }

			if (tAllWorkTimestamps.Count > 0)
			{
				if (goingFound == true)
				{


					//search for a regular pair that would allow further timestamps
					ZeiterfassungZeitstempel ersterGehenBuchungMitArbeitsTyp = null;


					// In list order, takes the first Gehen of type 0, whatever its project or
					// customer.
					foreach (ZeiterfassungZeitstempel z in tAllWorkTimestamps)
					{
						if (z.TimeTableTypeId == 0 && z.IstStart == false)
						{
							ersterGehenBuchungMitArbeitsTyp = z;
							break;
						}
					}

					//search for the last kommen buchung of the previous day
					var letzterKommenBuchungVorerstemGehen = ZeitstempelsInPeriod.LastOrDefault(z => z.TimeTableTypeId == 0 && z.IstStart == true && z.TimeStamp < anfangDesTages && z.TimeStamp > anfangDesTages.AddDays(-1));

					// Pairs that Kommen with the day's first Gehen only if the span is shorter
					// than NotPossibleArtbeitZeit; a longer span leaves the day list as it is.
					if (letzterKommenBuchungVorerstemGehen != null && ersterGehenBuchungMitArbeitsTyp != null &&
                        ersterGehenBuchungMitArbeitsTyp.TimeStamp - letzterKommenBuchungVorerstemGehen.TimeStamp < GlobalCache.Instance.GlobaleEinstellungen.NotPossibleArtbeitZeit)
					{
						tAllWorkTimestamps.Add(letzterKommenBuchungVorerstemGehen);
						kommenZeit = letzterKommenBuchungVorerstemGehen.TimeStamp;
						okStampsAvaiable = true;

						//hier ist das gehen zu viel!!
						if (IsGehenInMaxArtbeitZeit(
							letzterKommenBuchungVorerstemGehen, ersterGehenBuchungMitArbeitsTyp, ZeitstempelsInPeriod, (long)ersterGehenBuchungMitArbeitsTyp.UserId, withAutoPausen) == ArbeitZeitTyp.Blue)
						{

							isMehrArbeitsZeit = true;
						}
					}
				}
			}

			// Adds every stamp strictly between the previous day's Kommen and midnight. These and
			// the Kommen are appended after the day's stamps, so the result is not in time order;
			// the callers in this class use only its count.
			if (okStampsAvaiable == true && kommenZeit != null)
			{
				var prossibleMembers = ZeitstempelsInPeriod.FindAll(c =>
                    c.TimeStamp > kommenZeit &&
                    c.TimeStamp < anfangDesTages);

				tAllWorkTimestamps.AddRange(prossibleMembers);
			}

			return tAllWorkTimestamps;

		}

		/// <summary>
		/// Collects one day's stamps and, when the day ends with an open Kommen, extends it into
		/// the next day up to the matching Gehen, flagging isMehrArbeitsZeit if that span grades
		/// Blue. With a period list everything is computed from it; otherwise, given a user id,
		/// MonatsberichtService reads the stamps from the database; with neither, null is returned.
		/// </summary>
		public static List<ZeiterfassungZeitstempel> GetDayZeitstempelsFromPeriodOrFromDB(
			DateTime referenzTagAnfang,
			ref bool isMehrArbeitsZeit,
			List<ZeiterfassungZeitstempel> lastTagStempel,
			ulong? userId = null,
			List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod = null,
			bool withAutoPausen = true
			)
		{
			List<ZeiterfassungZeitstempel> tAllWorkTimestamps = null;

			if (ZeitstempelsInPeriod != null)
			{
				var offset = DateTimeUtil.GetOffsetLocalTimezone(referenzTagAnfang);

				var anfangDesTagesUrsprünglich =
                    new DateTimeOffset(DateTimeUtil.GetStartOfDay(referenzTagAnfang), offset);

				var anfangDesTages = anfangDesTagesUrsprünglich.AddSeconds(-1);
				//anfang des Tages immer eine Sekunde zurück als BIS IHR mit einer sekunde abstand noch zum Kommen gehört

				var endeDesTages =
                    new DateTimeOffset(DateTimeUtil.GetEndOfDay(referenzTagAnfang), offset);

				if (lastTagStempel == null)
				{
					// With the window opened one second early, a stamp exactly one second before
					// midnight is counted with this day.
					tAllWorkTimestamps = ZeitstempelsInPeriod.FindAll(c =>
                        c.TimeStamp >= anfangDesTages &&
                        c.TimeStamp <= endeDesTages);
				}
				else
				{
					tAllWorkTimestamps = ZeitstempelsInPeriod.FindAll(c =>
                        c.TimeStamp >= anfangDesTages &&
                        c.TimeStamp <= endeDesTages &&
                        !lastTagStempel.Any(s => s.Id == c.Id));
				}


				// Tracks the last plain Kommen and Gehen in list order: a plain Kommen sets false,
				// a plain Gehen after it sets true. Ending at false means the last plain Kommen
				// has no Gehen later that day. Example: Kommen 08:00, Gehen 12:00, Kommen 13:00
				// ends at false and triggers the next-day lookup.
				bool? istEinstempelungOderFahrt = null;

				bool okStampsAvaiable = false;

				DateTimeOffset? gehenZeit = null;

				foreach (ZeiterfassungZeitstempel sta in tAllWorkTimestamps)
				{
					if (sta.IstStart == true && sta.ProjektId == 0 &&
                        sta.KundeId == 0 && sta.TimeTableTypeId == 0)
					{
						istEinstempelungOderFahrt = false;
					}
					else if (istEinstempelungOderFahrt == false && sta.IstStart == false && sta.ProjektId == 0 &&
                        sta.KundeId == 0 && sta.TimeTableTypeId == 0)
					{
						istEinstempelungOderFahrt = true;
					}
				}

				if (tAllWorkTimestamps.Count > 0)
				{
					if (istEinstempelungOderFahrt == false)
					{
						// Last Kommen of type 0 on the day, in list order, any project or
						// customer.
						var letzterKommenBuchung = tAllWorkTimestamps.LastOrDefault(z => z.TimeTableTypeId == 0 && z.IstStart == true);

						var maxEndBuchung = GlobalCache.Instance.GlobaleEinstellungen.NotPossibleArtbeitZeit;
						// First Gehen of type 0 after end of day but within NotPossibleArtbeitZeit
						// of it; FirstOrDefault takes list order, so with a time-sorted list it is
						// the earliest one.
						var ersterGehenBuchungInNäxtemTag = ZeitstempelsInPeriod.FirstOrDefault(z => z.TimeTableTypeId == 0 && z.IstStart == false && z.TimeStamp > endeDesTages && z.TimeStamp < endeDesTages + maxEndBuchung);


						if (letzterKommenBuchung != null && ersterGehenBuchungInNäxtemTag != null)
						{
							// The pair is accepted only if no other Kommen lies between them and
							// the span stays under NotPossibleArtbeitZeit; otherwise the next
							// day's Gehen belongs to a later shift.
							if (ZeitstempelsInPeriod.FindAll(z => z.TimeStamp > letzterKommenBuchung.TimeStamp &&
                                z.TimeStamp < ersterGehenBuchungInNäxtemTag.TimeStamp).LastOrDefault(z => z.TimeTableTypeId == 0 && z.IstStart == true) == null &&
								ersterGehenBuchungInNäxtemTag.TimeStamp - letzterKommenBuchung.TimeStamp < maxEndBuchung)
							{
								tAllWorkTimestamps.Add(ersterGehenBuchungInNäxtemTag);
								gehenZeit = ersterGehenBuchungInNäxtemTag.TimeStamp;
								okStampsAvaiable = true;

								//hier ist das gehen zu viel!!

								if (IsGehenInMaxArtbeitZeit(letzterKommenBuchung, ersterGehenBuchungInNäxtemTag, ZeitstempelsInPeriod, (long)letzterKommenBuchung.UserId, withAutoPausen) == ArbeitZeitTyp.Blue)
								{
									isMehrArbeitsZeit = true;
								}
							}
						}
					}
				}

				if (okStampsAvaiable == true && gehenZeit != null)
				{


					// Adds the stamps after end of day and strictly before the accepted Gehen; the
					// Gehen itself was added above, so it is not listed twice.
					var prossibleMembers = ZeitstempelsInPeriod.FindAll(c =>
                           c.TimeStamp > endeDesTages &&
                           c.TimeStamp < gehenZeit);

					tAllWorkTimestamps.AddRange(prossibleMembers);

				}
			}
			else if (userId != null)
			{
				//Diese Stempel stehen nicht im Kontext der hereingegebenen Stempel. Alternativ direkte Datenbankabfrage
				tAllWorkTimestamps = MonatsberichtService.getZeitstempelFuerMitarbeiterUndTag((ulong)userId, referenzTagAnfang, lastTagStempel, false, withAutoPausen);
			}

			return tAllWorkTimestamps;
		}

		/// <summary>
		/// Çhecks if time stamps were entered correctly on the given day
		/// </summary>
		/// <param name="dayData">the data of the target day</param>
		/// <returns>Returns a list of TimeTableDayIssue corresponding to the found issues. It is empty if there no issues. (In this case there is at least 1 closed kommen-gehen pair </returns>
		public static IEnumerable<TimeTableDayIssue> VerifyDayData(TimeTableDay dayData, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod = null)
		{
			// The settings of the day's user, read for every day checked (GetMitarbeiterEinstellungen
			// caches them per user).
			mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen((ulong)dayData.User.ID);

			var issues = new List<TimeTableDayIssue>();

			// Nothing is checked for days before activation or while time tracking is inactive;
			// such days return an empty issue list.
			if (mitarbeiterEinstellungen.ZeiterfassungAktiv && mitarbeiterEinstellungen.ZeiterfassungAktivSeit.HasValue && mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value <= dayData.Date)
			{
				var allTimes = dayData.TimeStamps.Where(tt => tt.IsCheckInOut);
				var allPauses = dayData.TimeStamps.Where(tt => tt.IsPause);

				//Missing kommen nur, wenn der Tag geplant ist
				if (dayData.IsPlannedWorkDay)
				{
					// Stays true unless some calendar entry of the day is not work time, for
					// example an absence; only then may a planned day have no Kommen.
					bool calendarEntryNoWorkTime = true;

					if (dayData.CalendarEntries.Count > 0)
					{
						foreach(var calEntry in dayData.CalendarEntries)
						{
							if (!calEntry.IsWorkTime)
							{
								calendarEntryNoWorkTime = false;
								break;
							}
						}
					}

					if (calendarEntryNoWorkTime) //wenn abwesend ist es ok, wenn es keine Stempeldaten gibt
					{
						// MissingCheckIn needs a planned work day, no such entry and no check-in
						// start stamp.
						if (!dayData.TimeStamps.Any(tte => tte.IsCheckInOut && tte.IsStart))
						{
							issues.Add(TimeTableDayIssue.MissingCheckIn);
						}
					}
				}
				else if (dayData.TimeStamps.Any(tte => tte.IsCheckInOut && tte.IsStart))
				{
					issues.Add(TimeTableDayIssue.IllegalCheckIn);
				}

				if (allTimes.Any())
				{
					// More than two check-in/out stamps (Kommen and Gehen) mean several work
					// periods, reported without further checks.
					if (allTimes.Count() > 2)
					{
						issues.Add(TimeTableDayIssue.WorkdayMultipleTimes);
					}
					else
					{
						try
						{
							// With at most two stamps, two Kommen or two Gehen make
							// SingleOrDefault throw; the catch below then reports the day as
							// WorkdayMultipleTimes and drops the remaining checks for it.
							var times = allTimes.SingleOrDefault(tte => tte.IsStart);
							var timesEnd = allTimes.SingleOrDefault(tte => !tte.IsStart);

							// Kommen without Gehen: the current database time stands in as the
							// end. For a day up to today, the next day is searched for the closing
							// Gehen; if none is found the day is FutureTime. Example: checked in
							// this morning with no other stamp gives FutureTime.
							if (times != null)
							{
								if (timesEnd == null)
								{
									//Wenn der Tag noch gar nicht zu Ende ist:
									var lastZitAufServer = GlobalService.GetCurrentSQLTime();

									timesEnd = new TimeTableEntry();
									timesEnd.TimeStamp = lastZitAufServer;
									UInt64? usr = null;

									// die Aufgabe hier: die IsMehrArbeitsZeit erfassen

									if (dayData.Date <= lastZitAufServer.Date)
									{
										var isMehrArbeitsZeit = false;
										var nextZeitAnfangTag = dayData.Date.DateTime;
										if (dayData != null && dayData.User != null)
										{
											usr = (ulong)dayData.User.ID;
										}

										List<ZeiterfassungZeitstempel> leer = null;
										var kommen = ArbeitstagService.GetDayZeitstempelsFromPeriodOrFromDB(nextZeitAnfangTag, ref isMehrArbeitsZeit, leer, usr, ZeitstempelsInPeriod, true);

										// More than one stamp back means the day list held more
										// than the Kommen alone, such as a joined next-day Gehen
										// or pause stamps; only then can the over-maximum flag
										// raise ZuViel.
										if (kommen != null && kommen.Count > 1)
										{
											if (isMehrArbeitsZeit == true)
											{
												issues.Add(TimeTableDayIssue.ZuViel);
											}
										}
										else
										{
											issues.Add(TimeTableDayIssue.FutureTime);
										}
									}
								}
								else
								{
									// The tolerance is twice the setup time, in minutes: a setup
									// time of 5 allows 10 minutes short of plan.
									TimeSpan maxTimeOverRun = new TimeSpan(0, 2 * mitarbeiterEinstellungen.Ruestzeit, 0);

									var stempelZeit = dayData.ActualPauseTimeSum;

									var isAutoPause = false;
									// Automatic pause mode applies when any stamp is an automatic
									// work-time stamp and the day has exactly two stamps; then the
									// planned regular work time selects the deduction rule instead
									// of the recorded work time.
									foreach (var timee in dayData.TimeStamps)
									{
										if (timee.AutoWorktime)
										{
											isAutoPause = (dayData.TimeStamps.Count == 2);

											break;
										}
									}

									PausenabzugDefinition paDef = null;
									if (isAutoPause)
									{
										// The rule is looked up with the Kommen's date and time of
										// day, dropping its offset.
										paDef = EinstellungenService.ErmittleDauerAutoPausenabzug((ulong)dayData.User.ID, new DateTime(
											times.TimeStamp.Year,
											times.TimeStamp.Month,
											times.TimeStamp.Day,
											times.TimeStamp.Hour,
											times.TimeStamp.Minute,
											times.TimeStamp.Second), dayData.RegularWorkTime);
									}
									else
									{
										paDef = EinstellungenService.ErmittleDauerAutoPausenabzug((ulong)dayData.User.ID, new DateTime(
											times.TimeStamp.Year,
											times.TimeStamp.Month,
											times.TimeStamp.Day,
											times.TimeStamp.Hour,
											times.TimeStamp.Minute,
											times.TimeStamp.Second), dayData.ActualWorkTimeSum);
									}


									if (paDef != null)
									{
										TimeSpan? DauerAutomatischerPausenabzug = null;
										double AutomPausenzeit = 0;

										// When a deduction rule applies, the recorded pause sum is
										// replaced by the computed pause, which may be smaller or
										// larger.
										stempelZeit = ArbeitstagService.getPausendauer(
										  ref DauerAutomatischerPausenabzug,
										  dayData.ActualPauseTimeSum,
										  dayData.ActualPauseTimeSum,
										  paDef,
										  dayData.ActualWorkTimeSum,
										  ref AutomPausenzeit, (ulong)dayData.User.ID, dayData.User.OrgUnit.ID);
									}


									var actualPause = (stempelZeit);
									// Worked time minus pauses plus tolerance, compared with the
									// planned time. Example: raw 8:00, pause 0:45, tolerance 0:10,
									// planned 8:00 gives -0:35, so ZuWenig.
									var missingTime = dayData.RawWorkTime - actualPause + maxTimeOverRun - dayData.AccountPlannedWorkTime;
									if (!issues.Contains(TimeTableDayIssue.IllegalCheckIn) && missingTime < TimeSpan.Zero)
									{
										issues.Add(TimeTableDayIssue.ZuWenig);
									}

									// Kommen and Gehen are graded with automatic pauses; Blue adds
									// ZuViel, BlueMemo does not.
									if (ArbeitstagService.IsGehenInMaxArtbeitZeit(times, timesEnd, ZeitstempelsInPeriod, dayData.User.ID) == ArbeitZeitTyp.Blue)
									{
										issues.Add(TimeTableDayIssue.ZuViel);
									}
								}
							}
							else if (timesEnd != null)
							{
								if (times == null)
								{
									// Gehen without Kommen: the previous day is searched for the
									// Kommen; ZuViel is added only if a pairing comes back and
									// grades Blue, otherwise the day passes this check without an
									// issue.
									var isMehrArbeitsZeit = false;
									var nextZeitAnfangTag = dayData.Date.DateTime;

									List<ZeiterfassungZeitstempel> leer = null;

									var gehen = ArbeitstagService.GetDayZeitstempelsFromPeriodOrFromDBForGehen(nextZeitAnfangTag, ref isMehrArbeitsZeit, leer, (ulong)dayData.User.ID, ZeitstempelsInPeriod, true);

									if (gehen != null && gehen.Count > 1)
									{
										if (isMehrArbeitsZeit == true)
										{
											issues.Add(TimeTableDayIssue.ZuViel);
										}
									}
								}
								else
								{
									TimeSpan maxTimeOverRun = new TimeSpan(0, 2 * mitarbeiterEinstellungen.Ruestzeit, 0);

									var stempelZeit = dayData.ActualPauseTimeSum;

									var isAutoPause = false;
									foreach (var timee in dayData.TimeStamps)
									{
										if (timee.AutoWorktime)
										{
											isAutoPause = (dayData.TimeStamps.Count == 2);

											break;
										}
									}


									PausenabzugDefinition paDef = null;
									if (isAutoPause)
									{
										paDef = EinstellungenService.ErmittleDauerAutoPausenabzug((ulong)dayData.User.ID, new DateTime(
											times.TimeStamp.Year,
											times.TimeStamp.Month,
											times.TimeStamp.Day,
											times.TimeStamp.Hour,
											times.TimeStamp.Minute,
											times.TimeStamp.Second), dayData.RegularWorkTime);
									}
									else
									{
										paDef = EinstellungenService.ErmittleDauerAutoPausenabzug((ulong)dayData.User.ID, new DateTime(
											times.TimeStamp.Year,
											times.TimeStamp.Month,
											times.TimeStamp.Day,
											times.TimeStamp.Hour,
											times.TimeStamp.Minute,
											times.TimeStamp.Second), dayData.ActualWorkTimeSum);
									}

									if (paDef != null)
									{
										TimeSpan? DauerAutomatischerPausenabzug = null;
										double AutomPausenzeit = 0;

										var ergebnisPausenZeit = ArbeitstagService.getPausendauer(
										  ref DauerAutomatischerPausenabzug,
										  dayData.ActualPauseTimeSum,
										  dayData.ActualPauseTimeSum,
										  paDef,
										  dayData.ActualWorkTimeSum,
										  ref AutomPausenzeit, (ulong)dayData.User.ID, dayData.User.OrgUnit.ID);

										if (stempelZeit < ergebnisPausenZeit)
											stempelZeit = ergebnisPausenZeit;
									}

									var actualPause = (stempelZeit);
									var missingTime = dayData.RawWorkTime - actualPause + maxTimeOverRun - dayData.AccountPlannedWorkTime;
									if (!issues.Contains(TimeTableDayIssue.IllegalCheckIn) && missingTime < TimeSpan.Zero)
									{
										issues.Add(TimeTableDayIssue.ZuWenig);
									}

									if (ArbeitstagService.IsGehenInMaxArtbeitZeit(times, timesEnd, ZeitstempelsInPeriod, dayData.User.ID) == ArbeitZeitTyp.Blue)
									{
										issues.Add(TimeTableDayIssue.ZuViel);
									}
								}
							}
						}
						catch (InvalidOperationException)
						{
							// Sequence contains more than one matching element: two Kommen or two Gehen.
							issues.Add(TimeTableDayIssue.WorkdayMultipleTimes);
						}
					}
				}
			}

			return issues;
		}

		/// <summary>
		/// Planned working time of the day plus the pause deduction of the rule that applies to it,
		/// in hours converted to a TimeSpan. Example: planned 8:00 with a rule of 0.5 gives 8:30;
		/// with no rule the planned time alone.
		/// </summary>
		public static TimeSpan getPausenDauerForAtreitsZeit(ulong userId, DateTime tag)
		{
			TimeSpan dauer;
			TimeSpan arbeitsZeit = MitarbeiterService.GetSollArbeitszeit(tag, userId);

			PausenabzugDefinition paDef = EinstellungenService.ErmittleDauerAutoPausenabzug(userId, tag, arbeitsZeit);
			if (paDef != null)
			{
				 dauer = arbeitsZeit + TimeSpanUtil.FromDoubleHours(paDef.pausenabzug);
			}
			else
			{
				dauer = arbeitsZeit;
			}

			return dauer;
		}

		/// <summary>
		/// ermittelt die korrigierte Pausendauer anhand des eingestellten Berechnungsverfahrens für den automatischen Pausenabzug
		/// </summary>
		/// <param name="pausendauer"> die ursprünglich ermittelte Pausenzeit</param>
		/// <param name="furAutoPausen"> die erfasste Pausenzeit</param>
		/// <returns></returns>
		public static TimeSpan getPausendauer(ref TimeSpan? DauerAutomatischerPausenabzug, TimeSpan pausendauer, TimeSpan furAutoPausen, PausenabzugDefinition paDef, TimeSpan ReineTagesarbeitszeitSekundengenau, ref double AutomPausenzeit, ulong mitarbeiterID, int abteilungID = -1)
		{
			// Stays at the enum's default value when the chosen level has no method set.
			AutoPauseBV berechnungsverf = default(AutoPauseBV);

			var exdi = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiterID);

			// The method comes from the employee's settings unless they defer to the parent; then
			// from the department, which may in turn defer to the global setting.
			if (exdi.PauseSettingsParent == false)
			{
				if (exdi.BerechnungsverfAutomPausenabzug != null)
				{
					berechnungsverf = (AutoPauseBV)exdi.BerechnungsverfAutomPausenabzug.Value;
				}
			}
			else
			{
				if (abteilungID == -1)
				{
					//SOLLTE NOCH NICHT MEHR GEBRAUCHT WERDEN!
					abteilungID = MitarbeiterService.GetAbteilungenDesMitarbeiters(mitarbeiterID)[0].ID;
				}
				var di = SingletonBusinessFacade.Instance.ErmittleAbteilungsEinstellungen((ulong)abteilungID);

				if(di.PauseSettingsParent == false)
				{
					if(di.BerechnungsverfAutomPausenabzug != null)
					{
						berechnungsverf = (AutoPauseBV)di.BerechnungsverfAutomPausenabzug.Value;
					}
				}
				else
				{
					berechnungsverf = (AutoPauseBV)GlobalService.GetBerechnungsverfAutomPausenabzug().Value;
				}
			}

			// Only the two methods below change the pause; any other method returns pausendauer
			// unchanged, as does a null rule.
			if(paDef != null)
			{
				if (berechnungsverf == AutoPauseBV.AlleStundenOhneAZ)
				{
					pausendauer = getPausenOhneArbeitsZeit(ref DauerAutomatischerPausenabzug, pausendauer, furAutoPausen, paDef, ReineTagesarbeitszeitSekundengenau, ref AutomPausenzeit);
				}
				else if(berechnungsverf == AutoPauseBV.AlleStunden)
				{
					pausendauer = getPausendauerVollstaendig(ref DauerAutomatischerPausenabzug, pausendauer, furAutoPausen, paDef, ReineTagesarbeitszeitSekundengenau, ref AutomPausenzeit);
				}

				//hier darf es nichts anderes geben, weil die Ids von exdi verwendet werden!
			}

			return pausendauer;
		}

		/// <summary>
		/// Tiered deduction: recorded pauses are raised to the lower tier, and to the full
		/// deduction once work time passes azVon. Example: lower tier 0.5 h, full 0.75 h, azVon 9
		/// h, recorded 20 min, work 9:40: top-up to 30 min, then 9:30 exceeds 9 h, so the full 45
		/// min applies; the result is pausendauer plus 25 min.
		/// </summary>
		private static TimeSpan getPausendauerVollstaendig(ref TimeSpan? DauerAutomatischerPausenabzug, TimeSpan pausendauer, TimeSpan furAutoPausen, PausenabzugDefinition paDef, 
			TimeSpan reineTagesarbeitszeitSekundengenau, ref double automPausenzeit)
		{
			//unmodifizierte StufeVorher-Pause und Pausenabzug - MANUELL GAR KEINE BEDEUTUNG
			TimeSpan unModPausezeitStufeVorher = TimeSpanUtil.FromDoubleHours(paDef.pausenabzugStufeVorher);
			// The second tier is the difference between the full deduction and the lower tier, so
			// both tiers together equal paDef.pausenabzug.
			TimeSpan unModPausezeitStufeHoeher = TimeSpanUtil.FromDoubleHours(paDef.pausenabzug - paDef.pausenabzugStufeVorher);
			TimeSpan newPausenZeit = furAutoPausen;

			//Grundregel: Wenn die Gesamtpausenzeit kleiner als die Minimalpausenzeit ist (gemäß Einstellung "Stufe ~" erhöhen auf unModPausezeitStufeVorher 
			if (furAutoPausen < unModPausezeitStufeVorher)
			{
				DauerAutomatischerPausenabzug = unModPausezeitStufeVorher - furAutoPausen;
				automPausenzeit = automPausenzeit + DauerAutomatischerPausenabzug.Value.TotalHours;
				newPausenZeit = unModPausezeitStufeVorher;
			}

			//gesamter pausenarbeitszeit zugeordnet (AzVon? Undefined -> Wie im Hauptprogramm: Auf 0 setzen. 
			TimeSpan leistungsZeitAbzugPausenStufeVorher = new TimeSpan();
			if (DauerAutomatischerPausenabzug.HasValue)
			{
				// When the lower tier was topped up, the top-up is taken off the work time before
				// comparing it with azVon.
				leistungsZeitAbzugPausenStufeVorher = reineTagesarbeitszeitSekundengenau - DauerAutomatischerPausenabzug.Value;
			}

			// azVon must have a value here, since .Value on an empty nullable throws
			// InvalidOperationException.
			if (leistungsZeitAbzugPausenStufeVorher.TotalHours > paDef.azVon.Value || (!DauerAutomatischerPausenabzug.HasValue && reineTagesarbeitszeitSekundengenau.TotalHours > paDef.azVon.Value))
			{
				//in diesem Bereich die stufe höher auf die bereits umgelegte Pausenzeit dazu!
				if (unModPausezeitStufeVorher + unModPausezeitStufeHoeher > furAutoPausen)
				{
					DauerAutomatischerPausenabzug = unModPausezeitStufeVorher + unModPausezeitStufeHoeher - furAutoPausen;
					// automPausenzeit gains only the part above the already counted pause, so
					// across both tiers it adds exactly the total top-up.
					automPausenzeit = automPausenzeit + (unModPausezeitStufeVorher + unModPausezeitStufeHoeher - newPausenZeit).TotalHours;
					newPausenZeit = unModPausezeitStufeVorher + unModPausezeitStufeHoeher;
				}
			}

			// Adds the top-up, new pause minus recorded pause, to the pause the caller passed in;
			// with no top-up pausendauer comes back unchanged.
			return pausendauer + newPausenZeit - furAutoPausen;
		}


		private static TimeSpan getPausendauerAnteilig(ref AuswertungMonatsberichtTagDto tageswerte, ref TimeSpan pausendauer, PausenabzugDefinition paDef, TimeSpan ReineTagesarbeitszeitSekundengenau, ref double AutomPausenzeit)
		{
			TimeSpan leistungsZeitAbzugPausenSekundengenau = ReineTagesarbeitszeitSekundengenau;
			double leistungsZeitAbzugPausenStundengenau = 0;
			double leistungsZeitAbzugPausenStufeVorherStundengenau = 0;
			double leistungsZeitAbzugPausenAnteilStundengenau = 0;

			if (paDef.pausenabzug > 0)
				leistungsZeitAbzugPausenAnteilStundengenau = leistungsZeitAbzugPausenSekundengenau.TotalHours - (paDef.azVon.HasValue ? paDef.azVon.Value : 0);

			if (leistungsZeitAbzugPausenAnteilStundengenau > paDef.pausenabzug)
				leistungsZeitAbzugPausenStundengenau = paDef.pausenabzug;
			else
			{
				if (paDef.pausenabzug > 0)
					leistungsZeitAbzugPausenStufeVorherStundengenau = leistungsZeitAbzugPausenSekundengenau.TotalHours - (paDef.azVon.HasValue ? paDef.azVon.Value : 0);

				leistungsZeitAbzugPausenStufeVorherStundengenau += paDef.pausenabzugStufeVorher;
			}

			if (leistungsZeitAbzugPausenStufeVorherStundengenau > paDef.pausenabzug)
				leistungsZeitAbzugPausenStundengenau = paDef.pausenabzug;
			else
				leistungsZeitAbzugPausenStundengenau = leistungsZeitAbzugPausenStufeVorherStundengenau;

			//modifizierte StufeVorher-Pause und Pausenabzug
			TimeSpan automatischeZeitPausenabzugsStufeVorherSekundengenau = System.TimeSpan.FromHours(leistungsZeitAbzugPausenStundengenau);
			if (tageswerte.ReinePausenzeit <= automatischeZeitPausenabzugsStufeVorherSekundengenau)
			{
				tageswerte.DauerAutomatischerPausenabzug = automatischeZeitPausenabzugsStufeVorherSekundengenau - tageswerte.ReinePausenzeit;
				if (tageswerte.DauerAutomatischerPausenabzug.HasValue)
				{
					AutomPausenzeit = AutomPausenzeit + tageswerte.DauerAutomatischerPausenabzug.Value.TotalHours;
				}
				pausendauer = automatischeZeitPausenabzugsStufeVorherSekundengenau;
			}

			return pausendauer;
		}

		/// <summary>
		/// Deduction limited to the work time beyond azVon: the top-up is work above azVon, clamped
		/// between what is still missing to the lower tier and what is missing to the full
		/// deduction. Example: tiers 0.5 h and 0.75 h, azVon 6 h, recorded 10 min: work 6:05 gives
		/// 5 min, raised to 20; work 6:20 gives 20; work 7:00 gives 60, capped at 35.
		/// </summary>
		private static TimeSpan getPausenOhneArbeitsZeit(ref TimeSpan? DauerAutomatischerPausenabzug, TimeSpan pausendauer, TimeSpan furAutoPausen, PausenabzugDefinition paDef, TimeSpan ReineTagesarbeitszeitSekundengenau, ref double AutomPausenzeit)
		{
			TimeSpan unModPausenZeit1Sekundengenau;
			TimeSpan unModPausenZeit2Sekundengenau;
			TimeSpan unModPausenZeit3Sekundengenau = TimeSpan.FromHours(paDef.pausenabzug);

			// Still missing to the lower tier, floored at zero.
			unModPausenZeit1Sekundengenau = TimeSpan.FromHours(paDef.pausenabzugStufeVorher) - furAutoPausen;
			if (unModPausenZeit1Sekundengenau < new TimeSpan(0))
				unModPausenZeit1Sekundengenau = new TimeSpan(0);

			// Still missing to the full deduction, zero once recorded pauses exceed it.
			if (furAutoPausen > unModPausenZeit3Sekundengenau)
				unModPausenZeit2Sekundengenau = new TimeSpan(0);
			else
				unModPausenZeit2Sekundengenau = unModPausenZeit3Sekundengenau - furAutoPausen;

			TimeSpan leistungsZeitAbzugPausenSekundengenau;
			// A missing azVon counts as zero, so all work time counts toward the deduction.
			if(paDef.azVon.HasValue)
			{
				   //Beachte, dass es auch NULL heißen kann
				leistungsZeitAbzugPausenSekundengenau = Evrolor.Common.TimeSpanUtil.FromDoubleHours(paDef.azVon.Value);
			} else
			{
				//ist automatisch Null
				leistungsZeitAbzugPausenSekundengenau = new TimeSpan(0);
			}

			TimeSpan adjustedLeistungsZeitAbzugPausenSekundengenau;
			if (ReineTagesarbeitszeitSekundengenau > leistungsZeitAbzugPausenSekundengenau)
				adjustedLeistungsZeitAbzugPausenSekundengenau = ReineTagesarbeitszeitSekundengenau - leistungsZeitAbzugPausenSekundengenau;
			else
				adjustedLeistungsZeitAbzugPausenSekundengenau = new TimeSpan(0);

			// The upper clamp is applied first and the lower second, so if the lower bound were
			// ever above the upper one, the lower would win.
			if (adjustedLeistungsZeitAbzugPausenSekundengenau > unModPausenZeit2Sekundengenau)
				adjustedLeistungsZeitAbzugPausenSekundengenau = unModPausenZeit2Sekundengenau;

			if (adjustedLeistungsZeitAbzugPausenSekundengenau < unModPausenZeit1Sekundengenau)
				adjustedLeistungsZeitAbzugPausenSekundengenau = unModPausenZeit1Sekundengenau;

			// The result is the clamped top-up plus pausendauer; DauerAutomatischerPausenabzug and
			// AutomPausenzeit change only when the top-up is positive.
			TimeSpan automatischeZeitPausenabzugsStufeVorherSekundengenau = adjustedLeistungsZeitAbzugPausenSekundengenau + pausendauer;
			if (adjustedLeistungsZeitAbzugPausenSekundengenau > TimeSpan.FromMinutes(0))
			{
				DauerAutomatischerPausenabzug = adjustedLeistungsZeitAbzugPausenSekundengenau;
				AutomPausenzeit = AutomPausenzeit + DauerAutomatischerPausenabzug.Value.TotalHours;
			}

			return automatischeZeitPausenabzugsStufeVorherSekundengenau;
		}

		private static TimeSpan getPausenOhneArbeitsZeit_ALT(ref AuswertungMonatsberichtTagDto tageswerte, ref TimeSpan pausendauer, PausenabzugDefinition paDef, TimeSpan ReineTagesarbeitszeitSekundengenau, ref double AutomPausenzeit)
		{
			TimeSpan leistungsZeitAbzugPausenSekundengenau = ReineTagesarbeitszeitSekundengenau;
			double leistungsZeitAbzugPausenStundengenau = 0;
			double leistungsZeitAbzugPausenStufeVorherStundengenau = 0;
			double leistungsZeitAbzugPausenAnteilStundengenau = 0;

			if (paDef.pausenabzug > 0)
				leistungsZeitAbzugPausenAnteilStundengenau = leistungsZeitAbzugPausenSekundengenau.TotalHours - (paDef.azVon.HasValue ? paDef.azVon.Value : 0);

			if (leistungsZeitAbzugPausenAnteilStundengenau > paDef.pausenabzug)
				leistungsZeitAbzugPausenStundengenau = paDef.pausenabzug;
			else
			{
				if (paDef.pausenabzug > 0)
					leistungsZeitAbzugPausenStufeVorherStundengenau = leistungsZeitAbzugPausenSekundengenau.TotalHours - (paDef.azVon.HasValue ? paDef.azVon.Value : 0);

				leistungsZeitAbzugPausenStufeVorherStundengenau += paDef.pausenabzugStufeVorher;
			}

			if (leistungsZeitAbzugPausenStufeVorherStundengenau > paDef.pausenabzug)
				leistungsZeitAbzugPausenStundengenau = paDef.pausenabzug;
			else
				leistungsZeitAbzugPausenStundengenau = leistungsZeitAbzugPausenStufeVorherStundengenau;

			//modifizierte StufeVorher-Pause und Pausenabzug
			TimeSpan automatischeZeitPausenabzugsStufeVorherSekundengenau = System.TimeSpan.FromHours(leistungsZeitAbzugPausenStundengenau);
			if (tageswerte.ReinePausenzeit <= automatischeZeitPausenabzugsStufeVorherSekundengenau)
			{
				tageswerte.DauerAutomatischerPausenabzug = automatischeZeitPausenabzugsStufeVorherSekundengenau - tageswerte.ReinePausenzeit;
				if (tageswerte.DauerAutomatischerPausenabzug.HasValue)
				{
					AutomPausenzeit = AutomPausenzeit + tageswerte.DauerAutomatischerPausenabzug.Value.TotalHours;
				}
				pausendauer = automatischeZeitPausenabzugsStufeVorherSekundengenau;
			}

			return pausendauer;
		}

		//eigene ausgelagerte schnells Methode für ZE_App
		/// <summary>
		/// Çhecks if time stamps were entered correctly on the given day
		/// </summary>
		/// <param name="dayData">the data of the target day</param>
		/// <returns>Returns a list of TimeTableDayIssue corresponding to the found issues. It is empty if there no issues. (In this case there is at least 1 closed kommen-gehen pair </returns>
		public static IEnumerable<TimeTableIssue> VerifyDayDataShortTerm(TimeTableDay dayData)
		{
			// Checks core working hours, not completeness: only planned work days with one or two
			// check stamps are inspected, and at most one KernArbeitsZeit issue is raised per
			// branch. The stamp at fault is written to GlobalCache.Instance.TempZeitstempel for
			// the caller.
			MitarbeiterEinstellungen mit = MitarbeiterService.GetMitarbeiterEinstellungen((ulong)dayData.User.ID);
			var issues = new List<TimeTableIssue>();
			if (mit.ZeiterfassungAktiv && mit.ZeiterfassungAktivSeit.HasValue && mit.ZeiterfassungAktivSeit.Value <= dayData.Date)
			{
				if (dayData.IsPlannedWorkDay)
				{
					var allTimes = dayData.TimeStamps.Where(tt => tt.IsCheckInOut);

					var allPauses = dayData.TimeStamps.Where(tt => tt.IsPause);

					if (allTimes.Any() && allTimes.Count() <= 2)
					{
						try
						{
							var times = allTimes.SingleOrDefault(tte => tte.IsStart);
							var timesEnd = allTimes.SingleOrDefault(tte => !tte.IsStart);

							if (times != null)
							{
								if (timesEnd == null)
								{
									//Wenn der Tag noch gar nicht zu Ende ist:
									var dateStart = new DateTimeOffset(times.TimeStamp.Year, times.TimeStamp.Month, times.TimeStamp.Day, 0, 0, 0, times.TimeStamp.Offset);

									var eins = mit.Kernarbeitszeit1Von.HasValue;
									var zwei = mit.Kernarbeitszeit1Bis.HasValue;

									if (eins)
									{
										if (zwei)
										{
											var kern1start = dateStart;
											kern1start = kern1start.AddHours(mit.Kernarbeitszeit1Von.Value);

											var eins1 = mit.Kernarbeitszeit2Von.HasValue;
											var zwei1 = mit.Kernarbeitszeit2Bis.HasValue;

											if (eins1 && zwei1)
											{
												var busy1Start = allPauses.SingleOrDefault(tte => tte.IsStart);
												var busy1End = allPauses.SingleOrDefault(tte => !tte.IsStart);
											}

											// With only a Kommen, the day fails if the Kommen came
											// after the start of the first core block.
											if (times.TimeStamp > kern1start)
											{
												issues.Add(TimeTableIssue.KernArbeitsZeit);
												GlobalCache.Instance.TempZeitstempel = times.TimeStamp;
											}
										}
									}
								}
								else
								{
									var dateStart = new DateTimeOffset(timesEnd.TimeStamp.Year, timesEnd.TimeStamp.Month, timesEnd.TimeStamp.Day, 0, 0, 0, timesEnd.TimeStamp.Offset);

									var eins = mit.Kernarbeitszeit1Von.HasValue;
									var zwei = mit.Kernarbeitszeit1Bis.HasValue;

									if (eins)
									{
										if (zwei)
										{
											var kern1start = dateStart;
											kern1start = kern1start.AddHours(mit.Kernarbeitszeit1Von.Value);
											var kern1end = dateStart;
											kern1end = kern1end.AddHours(mit.Kernarbeitszeit1Bis.Value);

											// Once one violation is recorded the rest are skipped,
											// so the order below decides which stamp is reported.
											bool alreadyOverwritten = false;

											var eins1 = mit.Kernarbeitszeit2Von.HasValue;
											var zwei1 = mit.Kernarbeitszeit2Bis.HasValue;

											if (eins1 && zwei1)
											{
												var kern2start = dateStart;
												kern2start = kern2start.AddHours(mit.Kernarbeitszeit2Von.Value);
												var kern2end = dateStart;
												kern2end = kern2end.AddHours(mit.Kernarbeitszeit2Bis.Value);

												// A day with more than one pause start or pause end
												// makes SingleOrDefault throw; the catch below then
												// returns whatever issues were collected.
												var busy1Start = allPauses.SingleOrDefault(tte => tte.IsStart);
												var busy1End = allPauses.SingleOrDefault(tte => !tte.IsStart);

												// With two core blocks the checks run in order:
												// Kommen after block 1 start, pause start before
												// block 1 end, pause end after block 2 start, Gehen
												// before block 2 end.
												if (!alreadyOverwritten &&
													times.TimeStamp > kern1start)
												{
													issues.Add(TimeTableIssue.KernArbeitsZeit);
													GlobalCache.Instance.TempZeitstempel = times.TimeStamp;
													alreadyOverwritten = true;
												}

												if (!alreadyOverwritten &&
													busy1Start != null &&
													busy1Start.TimeStamp < kern1end)
												{
													issues.Add(TimeTableIssue.KernArbeitsZeit);
													GlobalCache.Instance.TempZeitstempel = busy1Start.TimeStamp;
													alreadyOverwritten = true;
												}

												if (!alreadyOverwritten &&
													busy1End != null &&
													busy1End.TimeStamp > kern2start)
												{
													issues.Add(TimeTableIssue.KernArbeitsZeit);
													GlobalCache.Instance.TempZeitstempel = busy1End.TimeStamp;
													alreadyOverwritten = true;
												}
												if (!alreadyOverwritten && timesEnd.TimeStamp < kern2end)
												{
													issues.Add(TimeTableIssue.KernArbeitsZeit);
													GlobalCache.Instance.TempZeitstempel = timesEnd.TimeStamp;
													alreadyOverwritten = true;
												}
											}
											else
											{
												// With only the first core block configured, the
												// Kommen must be before its start and the Gehen
												// after its end.
												if (!alreadyOverwritten &&
													times.TimeStamp > kern1start)
												{
													issues.Add(TimeTableIssue.KernArbeitsZeit);
													GlobalCache.Instance.TempZeitstempel = times.TimeStamp;
													alreadyOverwritten = true;
												}
												if (!alreadyOverwritten &&
													timesEnd.TimeStamp < kern1end)
												{
													issues.Add(TimeTableIssue.KernArbeitsZeit);
													GlobalCache.Instance.TempZeitstempel = timesEnd.TimeStamp;
													alreadyOverwritten = true;
												}
											}
										}
									}
								}
							}
							else if (timesEnd != null)
							{
								// With only a Gehen, it must not fall before the end of the last
								// configured core block.
								var dateStart = new DateTimeOffset(timesEnd.TimeStamp.Year, timesEnd.TimeStamp.Month, timesEnd.TimeStamp.Day, 0, 0, 0, timesEnd.TimeStamp.Offset);

								var eins = mit.Kernarbeitszeit1Von.HasValue;
								var zwei = mit.Kernarbeitszeit1Bis.HasValue;

								if (eins)
								{
									if (zwei)
									{
										var kern1end = dateStart;
										kern1end = kern1end.AddHours(mit.Kernarbeitszeit1Bis.Value);

										var eins1 = mit.Kernarbeitszeit2Von.HasValue;
										var zwei1 = mit.Kernarbeitszeit2Bis.HasValue;

										if (eins1 && zwei1)
										{
											var kern2end = dateStart;
											kern2end = kern2end.AddHours(mit.Kernarbeitszeit2Bis.Value);

											var busy1Start = allPauses.SingleOrDefault(tte => tte.IsStart);
											var busy1End = allPauses.SingleOrDefault(tte => !tte.IsStart);

											if (timesEnd.TimeStamp < kern2end)
											{
												issues.Add(TimeTableIssue.KernArbeitsZeit);
												GlobalCache.Instance.TempZeitstempel = timesEnd.TimeStamp;
											}
										}
										else if (timesEnd.TimeStamp < kern1end)
										{
											issues.Add(TimeTableIssue.KernArbeitsZeit);
											GlobalCache.Instance.TempZeitstempel = timesEnd.TimeStamp;
										}
									}
								}
							}
						}
						catch (InvalidOperationException)
						{
							//ignore... there is something left? Who cares.. System.InvalidOperationException: Sequence contains more than one matching element! 
						}
					}
				}
			}

			return issues;
		}

		/// <summary>
		/// Returns 1 when the month has a critical problem and 0 otherwise, recording the first
		/// problem in AbschliessbarInfo. Days are checked in order and the search stops at the
		/// first critical day; any exception is logged and counted as critical, so a failed check
		/// blocks closing the month.
		/// </summary>
		public static int ErmittleKritischeFehler(DateTime monat, Mitarbeiter mitarbeiter, ref MonatAbschliessbarInfo AbschliessbarInfo)
		{
			int kritFehlervorhanden = 0;

			DateTime Anfang = new DateTime(monat.Year, monat.Month, 1, 0, 0, 0);
			DateTimeOffset anfangD = new DateTimeOffset(Anfang);

			// The month runs from the first day at midnight to the last day at 23:59:59.999, both
			// in local offset.
			DateTime Ende = new DateTime(monat.Year, monat.Month, DateTime.DaysInMonth(monat.Year, monat.Month), 23, 59, 59, 999);
			DateTimeOffset endeD = new DateTimeOffset(Ende);

			TimeTableActionStates? timetableAvtionState = null;
			try
			{
				Mitarbeiter user = mitarbeiter;
				MitarbeiterEinstellungen mitEinst = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiter.ID);
				((User)user).ID = (long)mitarbeiter.ID;

				// Shortening to activation or entry date is on, so days before either never
				// appear.
				List<TimeTableDay> workDay =
					ArbeitstagService.GetWorkDayDataForTimeInterval(user, anfangD, endeD, true);


				List<TimeTableEntry> allStamps = new List<TimeTableEntry>();
				foreach (TimeTableDay dayData in workDay)
				{
					allStamps.AddRange(dayData.TimeStamps);
				}

				// All days' stamps are flattened into one time-sorted list, so the cross-midnight
				// lookups in VerifyDayData can find a Gehen on the next day or a Kommen on the
				// previous one.
				var zeitstempels = new List<ZeiterfassungZeitstempel>();
				foreach (var item in allStamps)
				{
					zeitstempels.Add(new ZeiterfassungZeitstempel(item));
				}

				zeitstempels = zeitstempels.OrderBy(z => z.TimeStamp).ToList();

				foreach (TimeTableDay dayData in workDay)
				{
					if (mitEinst.ZeiterfassungAktivSeit.HasValue)
					{
						if (dayData.Date < mitEinst.ZeiterfassungAktivSeit)
						{
							continue;
						}
					}

					var vds = VerifyDayData(dayData, zeitstempels);
					foreach (var i in vds.ToList())
					{
						// Only MissingCheckIn, FutureTime and ZuViel are critical; ZuWenig,
						// IllegalCheckIn and WorkdayMultipleTimes do not block closing.
						if (i == TimeTableDayIssue.MissingCheckIn ||
						   i == TimeTableDayIssue.FutureTime ||
						   i == TimeTableDayIssue.ZuViel)
						{

							AbschliessbarInfo.GrundAbschlussverhinderung =
							   AbschlussVerhinderungsgrund.KRITISCHER_FEHLER;

							AbschliessbarInfo.KritischeFehler.Add(i, dayData);
							kritFehlervorhanden = 1;
							break;
						}
					}

					// A day with no critical issue is still blocked if the latest edit, delete or
					// change action on any of its stamps counts as pending.
					if (kritFehlervorhanden == 0)
					{
						SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen();

						foreach (var timeStamp in dayData.TimeStamps)
						{
							// Only the last action of one of the four stamp-change types counts;
							// stamps without such actions give null and are skipped.
							timetableAvtionState = SingletonBusinessFacade.Instance.GetActionHistoryOfTimeStamp(
								   timeStamp.ID)
								   .Where(ae =>
										 ae.ActionType == TimeTableActionTypes.STAMP_EDIT ||
										 ae.ActionType == TimeTableActionTypes.STAMP_DELETE ||
										 ae.ActionType == TimeTableActionTypes.STAMP_DELETE_JUSTIFY ||
										 ae.ActionType == TimeTableActionTypes.STAMP_CHANGE).LastOrDefault()?
								   .ActionState;

							if (timetableAvtionState != null)
							{
								if (timetableAvtionState.Value.IsCountedAsPending())
								{
									AbschliessbarInfo.GrundAbschlussverhinderung =
										  AbschlussVerhinderungsgrund.KRITISCHER_FEHLER;

									AbschliessbarInfo.KritischeFehler.Add(TimeTableDayIssue.OpenJustifications, dayData);

									kritFehlervorhanden = 1;

									break;
								}
							}
						}
					}

					if (kritFehlervorhanden > 0)
					{
						break;
					}
				}
			}
			catch (Exception ex)
			{
				AppLogManager.Error(ex);
				kritFehlervorhanden = 1;
			}

			return kritFehlervorhanden;
		}

		/// <summary>
		/// Picks the working-time definition valid on the given day's weekday: definitions are
		/// sorted newest ValidFrom first, and the first one starting on or before the day, or one
		/// without ValidFrom, wins. Example: definitions from day 10 and day 40 of a year, day 20
		/// skips day 40 and takes day 10. With no match an empty definition comes back; the lookup
		/// runs under the cache's lock.
		/// </summary>
		public static ArbeitszeitDefinition ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(ulong userId, DateTime tag)
		{
			lock (Database.DBCache.Instance.AZDef_lock)
			{
				ArbeitszeitDefinition azDef = new ArbeitszeitDefinition();

				var dotw = ArbeitszeitDefinition.TransformToWorkWeekDay(tag.DayOfWeek);

				var AZDefS = ArbeitstagDB.ErmittleArbeitszeitDefinitionFuerTagUndMitarbeiter(userId, dotw);

				AZDefS = AZDefS.OrderByDescending(x => x.ValidFrom).ToList();

				AZDefS = new List<ArbeitszeitDefinition>(AZDefS.ToList());

				if (AZDefS.Count > 0)
				{
					for (int i = 0; i < AZDefS.Count; i++)
					{
						// Under the default comparer a null ValidFrom sorts lowest, so in
						// descending order such entries come last and serve as a fallback after
						// all dated ones.
						if (tag >= AZDefS[i].ValidFrom || AZDefS[i].ValidFrom == null)
						{
							azDef = AZDefS[i];
							break;
						}
					}
				}

				return azDef;
			}
		}
	}
}
