/*
 * Computes and books an automatic working time for an employee on one day. GetSollArbeitszeit
 * derives the target time from the day's profile or weekday definition, scaled per half day by
 * holidays and completed calendar entries. GetAutomatischeArbeitszeit turns this into a start and
 * an end using the configured start, the automatic break and the setup time.
 * CreateAutoZeitbuchungFuerVortag writes both stamps, each followed by an action record and a sync
 * of the current situation.
 */
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using EvroLor.UserManagement;
using User = EvroLor.UserManagement.User;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Evrolor.Zeiterfassung.Logic.Service
{
  public class SyncAutoArbeitszeitService
  {
    /// <summary>
    /// Returns the target time in whole seconds. Internally it is built in minutes, multiplied by
    /// the half-day factor, and forced to zero for days before time recording started while
    /// recording is active.
    /// </summary>
    public static TimeSpan GetSollArbeitszeit(DateTime tag, UInt64 mitarbeiterId)
    {

      // Datum des Tages als Anfang des Tages
      var referenzTagAnfang = new DateTime(tag.Year, tag.Month, tag.Day, 0, 0, 0, 0);

      var absenceUser = SingletoneUM4.Instance.am.GetUser(mitarbeiterId);

      var istZeiterfassungAktiv = GlobalService.IsZeiterfassungAktiviert();
      DateTimeOffset? zeiterfassungAbTag = GlobalService.GetZeiterfassungAktivSeit();
      // Without an activation date the start defaults to now, so while recording is active every
      // earlier moment yields zero.
      var zeiterfassungAbTagStart = DateTimeOffset.Now;
      if (zeiterfassungAbTag != null)
      {
        // Referenztag am Anfang der Tages lassen und nur Jahr, Monat und Tag übernehmen
        zeiterfassungAbTagStart = new DateTimeOffset(zeiterfassungAbTag.Value.Year, zeiterfassungAbTag.Value.Month, zeiterfassungAbTag.Value.Day, 0, 0, 0, zeiterfassungAbTag.Value.Offset);

      }

      var holidayList = SingletoneUM4.Instance.am.GetHolidayListOfUser(absenceUser);


      // A minimal Mitarbeiter is built from the user-management record, with the user ID as both
      // ID and context ID, just to query the day's profile.
      var mitarbeiter = new Mitarbeiter { ID = absenceUser.ID, KtxId = absenceUser.ID, IstHistorischeArbeitszeitAktiv = absenceUser.IstHistorischeArbeitszeitAktiv, IstMaxArbeitsZeitAktiv = absenceUser.IstMaxArbeitsZeitAktiv, KtxTyp = KontextTyp.Mitarbeiter };

      var Tagesinfo = MitarbeiterService.GetWorkTimeOnDay(tag, mitarbeiter);
      decimal templateWorkTime = 0;
      // Arbeitszeitprofil gefunden?
      if (Tagesinfo.Worktime != null)
      {
        templateWorkTime = Tagesinfo.Worktime.Value;
        // Auf die Feiertage schauen, ob Sie unterdrückt werden
        if (Tagesinfo.Schichten.Count == 1)
        {
          // With a single shift, holidays count only when that shift has VorrangFeiertage set.
          // With several shifts, holidays are ignored. With no shift, the list stays as loaded.
          if (!Tagesinfo.Schichten[0].VorrangFeiertage)
            holidayList = new List<CalendarDate>();
        }
        else if (Tagesinfo.Schichten.Count > 1)
        {
          holidayList = new List<CalendarDate>();
        }
      }
      else
      {
        // Without a profile, the value comes either from the definition valid on that day
        // (historic work times) or from the user's fixed value for the weekday.
        if (mitarbeiter.IstHistorischeArbeitszeitAktiv)
        {
          var workdefinition = ArbeitstagService.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(absenceUser.ID, tag);
          templateWorkTime = workdefinition.BerechnetTimeInMinuten();
        }
        else
        {
          templateWorkTime = (decimal)absenceUser.WorkTimeOnDay(tag.DayOfWeek);
        }
      }
      var entries = SingletoneUM4.Instance.am.GetCalendarEntriesOfUsers(new List<AbsenceUser> { absenceUser }, referenzTagAnfang, referenzTagAnfang, true, true, true, false, false);
      // Only completed entries count. They are split into non-absence and absence entries; open
      // entries affect neither half day.
      var acceptedEntries = entries.Where(ce => !ce.Type.IsAbsence && ce.IsCompleted);
      var acceptedAbsenceEntries = entries.Where(ce => ce.Type.IsAbsence && ce.IsCompleted);

      // The smallest VacationSubtractionValue among holidays on this date, or 1 when there are
      // none; for example, a half holiday of 0.5 gives 0.5.
      var factor = holidayList.Where(ftag => ftag.GetHolidayValue(referenzTagAnfang.Year) == referenzTagAnfang).Select(ftag => ftag.VacationSubtractionValue).DefaultIfEmpty(1).Min();
      // A half day gives 0.5 × factor if a completed non-absence entry covers it (a factor of 0
      // then counts as 1), 0 if a completed absence covers it, and otherwise factor/2. ALL_DAY
      // covers both halves.
      var absenceMorning = acceptedEntries.Any(ae => ae.EntryDayTime.ID == "MORNING" || ae.EntryDayTime.ID == "ALL_DAY") ? 0.5M * (factor == 0 ? 1 : factor) : (acceptedAbsenceEntries.Any(ae => ae.EntryDayTime.ID == "MORNING" || ae.EntryDayTime.ID == "ALL_DAY") ? 0 : factor / 2);
      var absenceAfternoon = acceptedEntries.Any(ae => ae.EntryDayTime.ID == "AFTERNOON" || ae.EntryDayTime.ID == "ALL_DAY") ? 0.5M * (factor == 0 ? 1 : factor) : (acceptedAbsenceEntries.Any(ae => ae.EntryDayTime.ID == "AFTERNOON" || ae.EntryDayTime.ID == "ALL_DAY") ? 0 : factor / 2);


      // Example: with 480 minutes, no holiday and a completed morning absence, the factor is 0 +
      // 0.5, giving 240 minutes. A holiday with factor 0 and no entries gives 0.
      var TageszeitanteileFaktor = absenceMorning + absenceAfternoon;
      var berechneteArbeitszeit = templateWorkTime * TageszeitanteileFaktor;

      if (istZeiterfassungAktiv && (tag.Ticks < zeiterfassungAbTagStart.Ticks))
      {
        berechneteArbeitszeit = 0;
      }

      // Minutes × 60 are floored to seconds; for example, 240 minutes become 14400 seconds.
      return new TimeSpan(0, 0, (int)(Math.Floor(berechneteArbeitszeit * (decimal)(60.0))));
    }

    /// <summary>
    /// Returns the automatic break for a day with this target time, or zero when no automatic break
    /// duration is configured.
    /// </summary>
    public static TimeSpan GetAutomatischerPausenabzugFuerAutomArbeitszeit(DateTime tag, UInt64 mitarbeiterId, TimeSpan Sollzeit)
    {
      TimeSpan Pausenabzug = new TimeSpan();
      TimeSpan SollzeitLokal = new TimeSpan(Sollzeit.Days, Sollzeit.Hours, Sollzeit.Minutes, Sollzeit.Seconds);
      // Suche die Dauer des automatischen Pausenabzugs
      var automatischePausendauer = EinstellungenService.ErmittleDauerAutoPausenabzug(mitarbeiterId, tag, SollzeitLokal);
      
      if (automatischePausendauer != null)
      {
        int arbeitszeitIdAmTag = -1;
        TimeSpan arbeitszeit = new TimeSpan();
        double ArbeitszeitBerechnet = 0.0;
        TimeSpan? timeToTheNextPause = null; // macht genau das was der name sagt
        // Called with zero worked time and -1 as the day's work-time ID. The values returned
        // through the ref parameters are discarded.
        Pausenabzug = ArbeitstagService.getPausendauer(ref timeToTheNextPause, arbeitszeit, arbeitszeit, automatischePausendauer, SollzeitLokal, ref ArbeitszeitBerechnet, mitarbeiterId, arbeitszeitIdAmTag);
      }
      return Pausenabzug;
    }

    /// <summary>
    /// Returns an unsaved booking, or null when no start time is configured or the target time is
    /// zero.
    /// </summary>
    public static Zeitbuchung GetAutomatischeArbeitszeit(DateTime tag, UInt64 mitarbeiterId)
    {
      Zeitbuchung createdZeitbuchung = null;

      var AutomArbeitszeitVon = EinstellungenService.GetVonAutomArbeitszeit(tag, mitarbeiterId);
      if (AutomArbeitszeitVon != null)
      {
        var SollZeitInTimeSpan = GetSollArbeitszeit(tag, mitarbeiterId);
        // Der automatisch anzurechnenden Pausenabzug muss auch berechnet werden
        if (SollZeitInTimeSpan.Ticks > 0)
        {
          createdZeitbuchung = new Zeitbuchung();
          var Pausenabzug = GetAutomatischerPausenabzugFuerAutomArbeitszeit(tag, mitarbeiterId, SollZeitInTimeSpan);
          var Ruestzeit = GetRuestzeitDesMitarbeiters(mitarbeiterId);


          var von = new DateTimeOffset(tag);
          // The offset comes from the Kind of tag. The start is midnight of that date plus the
          // configured start time.
          var von1 = new DateTimeOffset(tag.Year, tag.Month, tag.Day, 0, 0, 0, von.Offset);
          von1 = von1.AddTicks(AutomArbeitszeitVon.Value.Ticks);

          createdZeitbuchung.von = von1;

          var bis = new DateTimeOffset(tag.Year, tag.Month, tag.Day, 0, 0, 0, von.Offset);
          // End = start + target + break − twice the setup time. For example, start 07:00, target
          // 8:00, break 0:30 and setup 0:10 give 15:10.
          bis = bis.AddTicks(AutomArbeitszeitVon.Value.Ticks);
          bis = bis.AddTicks(SollZeitInTimeSpan.Ticks);
          if (Pausenabzug.Ticks > 0)
          {
            bis = bis.AddTicks(Pausenabzug.Ticks);
          }

          if (Ruestzeit.Ticks > 0)
          {
            TimeSpan ts = bis.Offset;
            long Abzugsticks = (Ruestzeit.Ticks * 2);
            long Bistick = bis.Ticks - Abzugsticks;
            bis = new DateTimeOffset(Bistick, ts);
          }
          
          createdZeitbuchung.bis = bis; 

          createdZeitbuchung.kommentar = "";

        }
      }
      return createdZeitbuchung;
    }

    private static TimeSpan GetRuestzeitDesMitarbeiters(UInt64 mitarbeiterId)
    {
      Int32 Ruestzeit = MitarbeiterService.GetRuestzeitDesMitarbeiters(mitarbeiterId);
      // Converts setup minutes to a TimeSpan; for example, 75 becomes 1 hour 15 minutes.
      return new TimeSpan((Ruestzeit / 60), (Ruestzeit % 60), 0);
    }

    /// <summary>
    /// Books the given day as a start and an end timestamp. Returns a status holding the booking,
    /// its two new IDs and an error code.
    /// </summary>
    public static AutoWorktimeStatus CreateAutoZeitbuchungFuerVortag(DateTime tag, UInt64 mitarbeiterId, String AutoZeitbuchungKommentar = null)
    {
      AutoWorktimeStatus AutoZeitbuchungStatus = new AutoWorktimeStatus();
      bool Erfolg = true;

      var yesterday_0 = tag.AddDays(0);

      // schauen ob auf dem Tag schon Zeitstempel vorhanden sind (Falls der Job zweimal ausgeführt wird)
      List<ZeiterfassungZeitstempel> zeitstempel = null;
      var monatsTimeStamps = Evrolor.Zeiterfassung.Logic.Service.MonatsberichtService.getZeitstempelFuerMitarbeiterUndTag(mitarbeiterId, yesterday_0, zeitstempel, false, true);
      if (monatsTimeStamps.Count() > 0)
      {
        AutoZeitbuchungStatus.Erfolgreich = false;
        AutoZeitbuchungStatus.Fehler = AutoWorktimeStatusFehler.BereitsZeitenAufDemTag;
        return AutoZeitbuchungStatus;
      }

      // Nach Arbeitszeitbeginn und -ende suchen
      Zeitbuchung createdAutoZeitbuchung = GetAutomatischeArbeitszeit(yesterday_0, mitarbeiterId);

      // Die automatische Zeitbuchungen speichern, so als wäre es manuell gebucht
      if (createdAutoZeitbuchung != null)
      {
        // Jetzt sehen wir uns erst den Zeitbeginn der Buchung an.        
        TimeTableEntryRequest fromRequest = new TimeTableEntryRequest() { UserID = (Int64)mitarbeiterId, TypeID = TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE, TimeStamp = createdAutoZeitbuchung.von, Comment = AutoZeitbuchungKommentar == null ? DataLocalizer.Instance.ResourceGetter.Get("TxtKommentarAutomZeitbuchung") : AutoZeitbuchungKommentar, IsStart = true, IsPending = false, AutoWorktime = true };
        // The start is stored with the passed comment or the localized default. A missing ID ends
        // the method before anything else is written.
        Int64? createdIDVon = TimeStampDB.InsertPanelTimeStamp(fromRequest, NettoZeitKorrekturTyp.ERFASST);
        if (!createdIDVon.HasValue)
        {
          AppLogManager.Important("CreateAutoZeitbuchungFuerVortag; createdIDVon is null");
          AutoZeitbuchungStatus.Erfolgreich = false;
          AutoZeitbuchungStatus.Fehler = AutoWorktimeStatusFehler.ZeitbeginnKonnteNichtGesetztWerden;
          return AutoZeitbuchungStatus;
        }
        createdAutoZeitbuchung.vonId = (UInt64)createdIDVon.Value;

        /** Aktion von dem Startzeitstempel anlegen */
        TimeStampDB.InsertTimeTableAction(new TimeTableAction()
        {
          ActionInitiatedUserID = (long)mitarbeiterId,
          ActionInitiatedTimeStamp = fromRequest.TimeStamp,
          ActionType = TimeTableActionTypes.EXTERN,
          ActionState = TimeTableActionStates.RECIVED,
          ActionDecidedUserID = (Int64)mitarbeiterId,
          ActionDecidedDateTime = fromRequest.TimeStamp,
          TimeTableEntryID = createdIDVon.Value,
          OldEntryValue = null,
          NewEntryValue = fromRequest.TimeStamp,
          SoftwareTyp = GlobalCache.Instance.sourceSoftwareTyp,
          SourceDeviceName = GlobalCache.Instance.deviceName,
          SourceIpaddress = GlobalCache.Instance.sourceIp,
          SourceGeretTyp = GlobalCache.Instance.sourceGeretTyp,
          ClientVersion = GlobalCache.Instance.clientVersion,
          ServerVersion = GlobalCache.Instance.serverVersion,
          Comment = String.Empty,
        });


        // aktualisiere die Insights lokal
        SyncManager.UpdateSyncObject(new SyncObject { SyncTyp = SyncTypEnum.AktuelleSituation, UserId = mitarbeiterId } );


        // Jetzt sehen wir uns erst den Zeitende an.
        TimeTableEntryRequest toRequest = new TimeTableEntryRequest() { UserID = (Int64)mitarbeiterId, TypeID = TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE, TimeStamp = createdAutoZeitbuchung.bis, IsStart = false, IsPending = false, AutoWorktime = true };
        // The end stamp has no comment. If it gets no ID, the method returns with the start stamp
        // and its action already written.
        Int64? createdIDBis = TimeStampDB.InsertPanelTimeStamp(toRequest, NettoZeitKorrekturTyp.ERFASST);
        if (!createdIDBis.HasValue)
        {
          AppLogManager.Important("CreateAutoZeitbuchungFuerVortag; createdIDVon is null.");
          AutoZeitbuchungStatus.Erfolgreich = false;
          AutoZeitbuchungStatus.Fehler = AutoWorktimeStatusFehler.ZeitbeginnKonnteNichtGesetztWerden;
          return AutoZeitbuchungStatus;
        }
        createdAutoZeitbuchung.bisId = (UInt64)createdIDBis.Value;


        /** Aktion vom Endzeitstempel anlegen */
        TimeStampDB.InsertTimeTableAction(new TimeTableAction()
        {
          ActionInitiatedUserID = (Int64)mitarbeiterId,
          ActionInitiatedTimeStamp = toRequest.TimeStamp,
          ActionType = TimeTableActionTypes.EXTERN,
          ActionState = TimeTableActionStates.RECIVED,
          ActionDecidedUserID = (Int64)mitarbeiterId,
          ActionDecidedDateTime = toRequest.TimeStamp,
          TimeTableEntryID = createdIDBis.Value,
          OldEntryValue = null,
          NewEntryValue = toRequest.TimeStamp,
          SoftwareTyp = GlobalCache.Instance.sourceSoftwareTyp,
          SourceDeviceName = GlobalCache.Instance.deviceName,
          SourceIpaddress = GlobalCache.Instance.sourceIp,
          SourceGeretTyp = GlobalCache.Instance.sourceGeretTyp,
          ClientVersion = GlobalCache.Instance.clientVersion,
          ServerVersion = GlobalCache.Instance.serverVersion,
          Comment = String.Empty,
        });


        // Sync von AutoZeitbuchung
        SyncManager.UpdateSyncObject(new SyncObject { SyncTyp = SyncTypEnum.AktuelleSituation, UserId = mitarbeiterId });

        AutoZeitbuchungStatus.Zeitbuchung = createdAutoZeitbuchung;
        AutoZeitbuchungStatus.Fehler = AutoWorktimeStatusFehler.Alles_supi;
      }
      else
      {
        // Reached when GetAutomatischeArbeitszeit returned null, that is, when there is no
        // configured start time or the target time is zero.
        Erfolg = false;
        AutoZeitbuchungStatus.Fehler = AutoWorktimeStatusFehler.KeineDayprofiltemplateGefunden;
      }


      AutoZeitbuchungStatus.Erfolgreich = Erfolg;
      return AutoZeitbuchungStatus;
    }
  }
}
