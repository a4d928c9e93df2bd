/*
 * Static service for employees' overtime accounts and the monthly closing of their time records.
 * Most members convert IDs between long and ulong and TimeSpan values to hours, then hand the work
 * to UeberstundenDB. IsMonatAbschliessbar decides whether a month may be closed.
 * MonatsabschlussSpeichern turns the monthly report into stored per-day rows plus one meta record,
 * and MonatsfreigabeSpeichern reopens a closed month. Balance changes, closings, releases and
 * calendar entry changes all end in SchattenArbeitszeitsaldoNachBedarfPflegen, which flags months
 * for recalculation and queues a resave sync job; the date helpers clamp to the later of global
 * activation, employee activation and entry date.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Common.Collections;
using Evrolor.Common.Core;
using Evrolor.Common.Core.Zeiterfassung;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Database;
using EvroLor.AbsenceManagement;
using EvroLor.UserManagement;
using OrganisationalUnit = EvroLor.UserManagement.OrganisationalUnit;
using System;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Logic.Service
{
public class UeberstundenService
{
  /// <summary>
  /// Builds the entry kinds that can be posted against an overtime account. The four base kinds are
  /// always returned, and the four surcharge kinds are added only while the global surcharge
  /// setting is on, so the result has four or eight items.
  /// </summary>
  public static List<UberstundenEintragArt> GetUeberstundenEntnahmeArten()
  {
    List<UberstundenEintragArt> uberstundenEintragArtList = new List<UberstundenEintragArt>();
    uberstundenEintragArtList.Add(UberstundenEintragArt.Entnahme);
    uberstundenEintragArtList.Add(UberstundenEintragArt.Verfall);
    uberstundenEintragArtList.Add(UberstundenEintragArt.Gutschrift);
    uberstundenEintragArtList.Add(UberstundenEintragArt.Reduzierung);
    if (GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv)
    {
      uberstundenEintragArtList.Add(UberstundenEintragArt.Zuschlag);
      uberstundenEintragArtList.Add(UberstundenEintragArt.ZuschlagGutschrift);
      uberstundenEintragArtList.Add(UberstundenEintragArt.ZuschlagReduzierung);
      uberstundenEintragArtList.Add(UberstundenEintragArt.Zuschlagverfall);
    }
    return uberstundenEintragArtList;
  }

  /// <summary>
  /// Reports the stored standard account stand as decimal hours, so a stand of 7 h 30 min becomes
  /// 7.5; the result's Value is read without a check, and
  /// HatUeberstundenkontoStandDesMitarbeitersZumMonat is the matching existence query.
  /// </summary>
  public static decimal GetKontostandUeberstundenStandardkonto(long mitarbeiterId, System.DateTime monat) => Convert.ToDecimal(UeberstundenDB.GetUeberstundenkontoStandDesMitarbeitersZumMonat((ulong) mitarbeiterId, monat).Value.TotalHours);

  public static bool HatUeberstundenkontoStandDesMitarbeitersZumMonat(long mitarbeiterId, System.DateTime monat) => UeberstundenDB.HatUeberstundenkontoStandDesMitarbeitersZumMonat((ulong) mitarbeiterId, monat);

  /// <summary>
  /// Same hour conversion as the standard account getter, but a month without a stored stand yields
  /// null instead of a number.
  /// </summary>
  public static double? GetUeberstundenkontoStand(long mitarbeiterId, System.DateTime monat)
  {
    TimeSpan? uberstundenkontoStand = UeberstundenDB.GetUeberstundenkontoStand((ulong) mitarbeiterId, monat);
    return !uberstundenkontoStand.HasValue ? new double?() : new double?(uberstundenkontoStand.Value.TotalHours);
  }

  /// <summary>
  /// Returns the still open balance of the month in hours, or null when the database returns none.
  /// </summary>
  public static double? GetOffeneMonatsStand(long mitarbeiterId, System.DateTime monat)
  {
    TimeSpan? monatsStand = UeberstundenDB.GetOffeneMonatsStand((ulong) mitarbeiterId, monat);
    return !monatsStand.HasValue ? new double?() : new double?(monatsStand.Value.TotalHours);
  }

  /// <summary>
  /// Reads the shadow working time balance stored for a past month; the result stays null unless a
  /// stored row exists.
  /// </summary>
  public static TimeSpan? GetKontostandSchattenArbeitszeit(long mitarbeiterId, System.DateTime monat)
  {
    TimeSpan? arbeitszeit = new TimeSpan?();
    // Only months before the current one have a shadow balance: if today is in June, June and
    // every later month return null at once, while May goes on to the database.
    if (monat.Year > System.DateTime.Now.Year || monat.Year == System.DateTime.Now.Year && monat.Month >= System.DateTime.Now.Month)
      return new TimeSpan?();
    StringHashMap arbeitszeitSaldo = UeberstundenDB.GetKontostandSchattenArbeitszeit(mitarbeiterId, monat);
    // The returned map carries an id of 0 or less when no row was found, and only a positive id
    // makes the stored kontostand the result.
    if ((long)arbeitszeitSaldo.Value("id") > 0L)
      arbeitszeit = new TimeSpan?((TimeSpan)arbeitszeitSaldo.Value("kontostand"));
    return arbeitszeit;
  }

  /// <summary>
  /// Takes the closing date from the monthly report that MonatsberichtService builds for the month;
  /// it is null while the month is not closed.
  /// </summary>
  public static DateTime? GetAbschlussdatumUeberstundenStandardkonto(long mitarbeiterId, System.DateTime monat) => MonatsberichtService.getMonatsberichtTageEinzeln((ulong) mitarbeiterId, monat, true).AbgeschlossenAm;

  public static List<AbsenceUser> GetUserListForCalendar(bool loadAliases, int appVisible) => UeberstundenDB.GetUserListForCalendar(loadAliases, appVisible);

  public static CalendarEntryList GetOvertimeEntriesOfUsers(
    List<AbsenceUser> users,
    System.DateTime startDate,
    System.DateTime endDate,
    bool adjustDates = true)
  {
    return UeberstundenDB.GetOvertimeEntriesOfUsers(users, startDate, endDate, adjustDates);
  }

  /// <summary>
  /// Writes a new overtime stand for the month and then has the shadow balance rebuilt from that
  /// month on, so later months pick up the changed value.
  /// </summary>
  public static void SetKontostandUeberstunden(
    ulong mitarbeiterId,
    System.DateTime monat,
    double newStand,
    string kommentar)
  {
    UeberstundenDB.SetKontostandUeberstunden(mitarbeiterId, monat, newStand, kommentar);
    UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(mitarbeiterId, new DateTime?(monat));
  }

  public static (MetaZeitbuchungMonatsabschluss meta, int MetaId) GetMonatsabschlussMeta(
    ulong mitarbeiterId,
    System.DateTime berichtsMonat)
  {
    return UeberstundenDB.GetMonatsabschlussMeta(mitarbeiterId, berichtsMonat);
  }

  /// <summary>
  /// Decides whether the employee's month may be closed, and otherwise writes the first failing
  /// reason into the caller's AbschliessbarInfo. Passing ge avoids loading the global settings
  /// again; if they still cannot be loaded, the result is false and no reason is set.
  /// </summary>
  public static bool IsMonatAbschliessbar(
    ulong mitarbeiterid,
    System.DateTime monat,
    ref MonatAbschliessbarInfo AbschliessbarInfo,
    GlobaleEinstellungen ge = null)
  {
    bool abschliessbar = false;
    MitarbeiterEinstellungen mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiterid, false);
    if (ge == null)
      ge = SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen();
    if (ge == null)
      return abschliessbar;
    // Time recording must be switched on, with an activation time, both globally and for the
    // employee, before any other check runs; the later checks read these activation values.
    if (!ge.ZeiterfassungAktiv || !ge.ZeiterfassungAktivSeit.HasValue || !mitarbeiterEinstellungen.ZeiterfassungAktiv || !mitarbeiterEinstellungen.ZeiterfassungAktivSeit.HasValue)
    {
      AbschliessbarInfo.GrundAbschlussverhinderung = AbschlussVerhinderungsgrund.ZeiterfassungNichtAktiv;
      return abschliessbar;
    }
    bool mayEditUserTimestamps = ZeitstempelService.ZE_MayEditUserTimestamps(mitarbeiterid);
    bool monatAbgeschlossen = UeberstundenService.IsMonatAbgeschlossen(mitarbeiterid, monat);
    // A closed later month blocks closing this one, because closing again in the middle would
    // leave the later closed balances out of step.
    bool folgemonatAbgeschlossen = SingletonBusinessFacade.Instance.IsMindEinFolgemonatAbgeschlossen(mitarbeiterid, monat);
    System.DateTime endOfMonth = DateTimeUtil.GetEndOfMonth(monat);
    DateTimeOffset dateTimeOffset = new DateTimeOffset(endOfMonth);
    bool vorGlobalerAktivierung = dateTimeOffset < ge.ZeiterfassungAktivSeit.Value;
    // The month counts as before activation when its end lies before either the global or the
    // employee's activation time, so an end before either one blocks closing.
    bool vorAktivierung = vorGlobalerAktivierung || dateTimeOffset < mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value;
    bool vormonatAbgeschlossen = UeberstundenService.IsMonatAbgeschlossen(mitarbeiterid, monat.AddMonths(-1));
    System.DateTime monatAnfang = DateTimeUtil.GetStartOfMonth(monat);
    System.DateTime monatEnde = DateTimeUtil.GetEndOfMonth(monat);
    // Both bounds are inclusive, so an activation at the very start or the very end of the month
    // still counts as activation in that month.
    bool aktivierungImMonat = new DateTimeOffset(monatAnfang) <= mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value && mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value <= new DateTimeOffset(monatEnde);
    DateTime? Eintrittstag = new DateTime?();
    bool monatDesEintritts = MitarbeiterService.IsMonatDesEintritts(mitarbeiterid, monat, ref Eintrittstag);
    // A month is the start month when the previous month is closed, time recording was activated
    // in it, or the employee entered in it; the non-short-circuit | evaluates all three flags.
    bool startmonatErreicht = vormonatAbgeschlossen | aktivierungImMonat | monatDesEintritts;
    // All conditions must hold. For example, a user with edit rights, an open month, no closed
    // later month, an end after activation and a closed previous month gives true.
    abschliessbar = (mayEditUserTimestamps && !monatAbgeschlossen && !folgemonatAbgeschlossen && !vorAktivierung) & startmonatErreicht;
    if (abschliessbar)
      return abschliessbar;
    // Reasons are checked in a fixed priority: missing permission, closed month, end before
    // activation, start month not reached. Only the first one that applies is recorded.
    if (!mayEditUserTimestamps)
    {
      AbschliessbarInfo.GrundAbschlussverhinderung = AbschlussVerhinderungsgrund.KeineBerechtigung;
      AbschliessbarInfo.Mitarbeiter = MitarbeiterService.ErmittleAktuellEingeloggtenMitarbeiter();
    }
    else if (monatAbgeschlossen)
    {
      AbschliessbarInfo.GrundAbschlussverhinderung = AbschlussVerhinderungsgrund.MonatIstAbgeschlossen;
      AbschliessbarInfo.Monat = monat.AddMonths(-1);
    }
    else if (vorAktivierung)
    {
      AbschliessbarInfo.GrundAbschlussverhinderung = AbschlussVerhinderungsgrund.ZeiterfassungWurdeSpaeterAktiviert;
      AbschliessbarInfo.RefZeitpunkt = dateTimeOffset;
      // Reports whichever activation blocked the month, taking the global time when the month ends
      // before it and the employee's time otherwise.
      AbschliessbarInfo.AktivierungDerZeiterfassung = vorGlobalerAktivierung ? ge.ZeiterfassungAktivSeit.Value : mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value;
    }
    else if (!startmonatErreicht)
    {
      AbschliessbarInfo.GrundAbschlussverhinderung = AbschlussVerhinderungsgrund.ErsteNichtAbgeschlossenenMonat;
      // Points the caller at the month that has to be closed first, because months are closed in
      // sequence from the start month on.
      DateTime ersteNichtAbgeschlossenenMonat = SingletonBusinessFacade.Instance.GetErsteNichtAbgeschlossenenMonat(mitarbeiterid);
      AbschliessbarInfo.Monat = ersteNichtAbgeschlossenenMonat;
    }
    return abschliessbar;
  }

  /// <summary>
  /// A month counts as closed if either the V2 closing store or the older store marks it as closed;
  /// V2 is asked first, and the older store only when V2 says no.
  /// </summary>
  public static bool IsMonatAbgeschlossen(ulong mitarbeiterId, System.DateTime monat)
  {
    if (UeberstundenService.IsMonatAbgeschlossenV2(mitarbeiterId, monat))
      return true;
    return UeberstundenDB.IsMonatAbgeschlossen(mitarbeiterId, monat);
  }

  public static bool IsMonatAbgeschlossenV2(ulong mitarbeiterId, System.DateTime monat) => UeberstundenDB.IsMonatAbgeschlossen_V2(mitarbeiterId, monat);

  public static double? GetUeberstundenAkt(ulong mitarbeiterId, System.DateTime monat) => UeberstundenDB.GetUeberstundenAkt(mitarbeiterId, monat);

  /// <summary>
  /// Saves the closing snapshot and then rebuilds the shadow balance from the closed month on; the
  /// order matters because the rebuild reads the new closing state.
  /// </summary>
  public static void MonatsabschlussSpeichern(
    Mitarbeiter mitarbeiter,
    System.DateTime monat,
    double? standardKonto,
    string kommentar,
    List<ZuschlagProTag> monatsZuschlage)
  {
    UeberstundenService.MonatsabschlussSpeichernProTag(mitarbeiter, monat, standardKonto, kommentar, monatsZuschlage);
    UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(mitarbeiter.ID, new DateTime?(monat));
  }

  /// <summary>
  /// Turns the monthly report into one row per booking, or a single row for a day without bookings,
  /// adds a meta record with the month totals, and stores both along with the surcharges per day.
  /// </summary>
  public static void MonatsabschlussSpeichernProTag(
    Mitarbeiter mitarbeiter,
    System.DateTime monat,
    double? standardKonto = null,
    string kommentar = "",
    List<ZuschlagProTag> monatsZuschlage = null)
  {
    try
    {
      // Any day within the month is moved to its first day, so report, meta record and vacation
      // due date all refer to the same month.
      monat = DateTimeUtil.GetFirstDayOfMonth(monat);
      bool noWeeklyDay = false;
      bool monthly = true;
      bool zuschlagAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
      // The global surcharge switch can be narrowed per employee: when it is on globally, a value
      // set on the employee overrides it, and when it is off globally the employee value is not
      // read.
      if (zuschlagAktiv)
      {
        MitarbeiterEinstellungen userEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiter.ID, false);
        bool? nullable;
        if (userEinstellungen.ZuschlagAktivMA.HasValue)
        {
          nullable = userEinstellungen.ZuschlagAktivMA;
          zuschlagAktiv = nullable.Value;
        }
      }
      bool zusatzOption = false;
      bool forZE = false;
      MonatsAllWerte monatsberichtTageEinzeln = MonatsberichtService.getMonatsberichtTageEinzeln(mitarbeiter, monat, zusatzOption, zuschlagAktiv, ref noWeeklyDay, ref forZE, monthly);
      List<ZeitbuchungMonatsabschluss> list = new List<ZeitbuchungMonatsabschluss>();
      foreach (AuswertungMonatsberichtTagDto monatsberichtTag in monatsberichtTageEinzeln.Tage)
      {
        if (monatsberichtTag.zeitbuchungen.Count > 0)
        {
          int buchungIndex = -1;
          foreach (Zeitbuchung zeitbuchung in monatsberichtTag.zeitbuchungen)
          {
            ++buchungIndex;
            ZeitbuchungMonatsabschluss monatsabschluss = new ZeitbuchungMonatsabschluss();
            // Day-level data such as notes, totals, target and actual time and the automatic break
            // go only on the first booking row of a day, so they are not repeated for each booking
            // of that day.
            if (buchungIndex == 0)
            {
              monatsabschluss.Hinweis = UeberstundenService.GetHinweis(monatsberichtTag, zeitbuchung);
              monatsabschluss.AbwesenheitDetail = monatsberichtTag.AbwesenheitsdetailsKummuliert();
              monatsabschluss.AnwesenheitDetail = monatsberichtTag.AnwesenheitsEntryDetailsKumuliert();
              monatsabschluss.TotalAbgefeiert = monatsberichtTag.TotalAbgefeiert;
              monatsabschluss.TotalAusgezahlt = monatsberichtTag.TotalAusgezahlt;
              monatsabschluss.TotalGutschrift = monatsberichtTag.TotalGutschrift;
              monatsabschluss.TotalReduzierung = monatsberichtTag.TotalReduzierung;
              monatsabschluss.Tagessoll = monatsberichtTag.SollTagesarbeitszeit;
              monatsabschluss.Tagesist = monatsberichtTag.Tagesarbeitszeit;
              monatsabschluss.KeineAZ = monatsberichtTag.keineArbeitszeitGeplant;
              monatsabschluss.Anwesenheit = monatsberichtTag.anwesenheit;
              monatsabschluss.Abwesenheit = monatsberichtTag.abwesenheit;
              monatsabschluss.feiertagName = monatsberichtTag.FeiertagName;
              if (monatsberichtTag.DauerAutomatischerPausenabzug.HasValue)
                monatsabschluss.AutoPause = new TimeSpan?(monatsberichtTag.DauerAutomatischerPausenabzug.Value);
              else
                monatsabschluss.AutoPause = new TimeSpan?(new TimeSpan());
            }
            monatsabschluss.Tag = monatsberichtTag.tagesdatum;
            monatsabschluss.KW = monatsberichtTag.KW;
            // Every row still carries its own booking window, time type and correction flag, plus
            // the day, week, standby and sick or vacation markers.
            monatsabschluss.Von = new DateTimeOffset?(zeitbuchung.von);
            monatsabschluss.Bis = new DateTimeOffset?(zeitbuchung.bis);
            monatsabschluss.Zeittyp = zeitbuchung.zeittyp.Id;
            monatsabschluss.Zeittyptext = zeitbuchung.zeittyp.Bezeichnung;
            monatsabschluss.IsKorrektur = zeitbuchung.korrekturbuchung;
            monatsabschluss.StandByDaySum = monatsberichtTag.StandByDaySum;
            monatsabschluss.IsSickDay = monatsberichtTag.IsSickDay;
            monatsabschluss.IsVacationDay = monatsberichtTag.IsVacationDay;
            list.Add(monatsabschluss);
          }
        }
        else
        {
          // A day without bookings still gets exactly one row with its day values, so every day of
          // the report appears in the stored closing.
          ZeitbuchungMonatsabschluss monatsabschluss = new ZeitbuchungMonatsabschluss()
          {
            Hinweis = UeberstundenService.GetHinweis(monatsberichtTag, (Zeitbuchung) null),
            AbwesenheitDetail = monatsberichtTag.AbwesenheitsdetailsKummuliert(),
            AnwesenheitDetail = monatsberichtTag.AnwesenheitsEntryDetailsKumuliert(),
            TotalAbgefeiert = monatsberichtTag.TotalAbgefeiert,
            TotalAusgezahlt = monatsberichtTag.TotalAusgezahlt,
            TotalGutschrift = monatsberichtTag.TotalGutschrift,
            TotalReduzierung = monatsberichtTag.TotalReduzierung,
            KW = monatsberichtTag.KW,
            Tag = monatsberichtTag.tagesdatum,
            Tagessoll = monatsberichtTag.SollTagesarbeitszeit,
            Tagesist = monatsberichtTag.Tagesarbeitszeit,
            KeineAZ = monatsberichtTag.keineArbeitszeitGeplant,
            Anwesenheit = monatsberichtTag.anwesenheit,
            Abwesenheit = monatsberichtTag.abwesenheit,
            feiertagName = monatsberichtTag.FeiertagName,
            StandByDaySum = monatsberichtTag.StandByDaySum,
            IsSickDay = monatsberichtTag.IsSickDay,
            IsVacationDay = monatsberichtTag.IsVacationDay
          };
          list.Add(monatsabschluss);
        }
      }
      MetaZeitbuchungMonatsabschluss metaMonatsabschluss = new MetaZeitbuchungMonatsabschluss();
      metaMonatsabschluss.Kommentar = kommentar;
      metaMonatsabschluss.MitarbeiterID = mitarbeiter.ID;
      // The closing time is the local current time, while Monat is again normalized to the first
      // day of the month.
      metaMonatsabschluss.AbschlussDatum = System.DateTime.Now;
      metaMonatsabschluss.IsAbschluss = true;
      metaMonatsabschluss.MitarbeiterName = mitarbeiter.FullName;
      metaMonatsabschluss.Monat = DateTimeUtil.GetFirstDayOfMonth(monat);
      metaMonatsabschluss.Personalnummer = mitarbeiter.PersonnelNumber;
      metaMonatsabschluss.Abteilung = mitarbeiter.OrgUnitName;
      metaMonatsabschluss.Firma = SingletoneUM4.Instance.am.GetOrganisationalUnitByIDLight(0).Name;
      metaMonatsabschluss.IstAZ = monatsberichtTageEinzeln.Arbeitszeit;
      metaMonatsabschluss.SollAZ = monatsberichtTageEinzeln.SollArbeitszeit;
      metaMonatsabschluss.AnzahlFeiertage = monatsberichtTageEinzeln.AnzahlFeiertage;
      metaMonatsabschluss.minusDifferenzAnrechnen = monatsberichtTageEinzeln.MinusDiffAnrechnen;
      metaMonatsabschluss.AutoPauseAbzuege = monatsberichtTageEinzeln.AutomPausenabzuege;
      metaMonatsabschluss.AbwesenheitTage = monatsberichtTageEinzeln.AnzahlAbwesenheitTage;
      metaMonatsabschluss.MonatPauseZeit = monatsberichtTageEinzeln.Pausenzeit;
      metaMonatsabschluss.lcid = System.Globalization.CultureInfo.CurrentCulture.LCID;
      metaMonatsabschluss.IsZuschlagAktiv = new bool?(zuschlagAktiv);
      if (monatsberichtTageEinzeln.UeberstundenMax.HasValue)
        metaMonatsabschluss.UeberstundenMax = new double?(monatsberichtTageEinzeln.UeberstundenMax.Value);
      // An explicitly passed standard account value takes precedence over the current standard
      // account value computed by the report.
      if (standardKonto.HasValue)
        metaMonatsabschluss.UeberstundenAkt = standardKonto.Value;
      else
        metaMonatsabschluss.UeberstundenAkt = monatsberichtTageEinzeln.StandardkontoAktuell;
      metaMonatsabschluss.UeberstundenIsVerfall = monatsberichtTageEinzeln.IstVerfallen;
      metaMonatsabschluss.UeberstundenVerfall = monatsberichtTageEinzeln.UeberstundenVerfall;
      metaMonatsabschluss.UeberstundenIsGekappt = monatsberichtTageEinzeln.IstGekappt;
      metaMonatsabschluss.UeberstundenGekappt = monatsberichtTageEinzeln.Gekappt;
      if (monatsberichtTageEinzeln.UeberstundenkontoMax.HasValue)
        metaMonatsabschluss.UeberstundenktoMax = new double?(monatsberichtTageEinzeln.UeberstundenkontoMax.Value);
      metaMonatsabschluss.UeberstundenAuszahlen = monatsberichtTageEinzeln.UeberstundenAuszahlen;
      metaMonatsabschluss.UeberstundenktoIsGek = monatsberichtTageEinzeln.IstVerfall_KontoMax;
      metaMonatsabschluss.UeberstundenktoGekRest = monatsberichtTageEinzeln.Verfall_KontoMax;
      metaMonatsabschluss.UeberstundenAuszAZ = monatsberichtTageEinzeln.UeberstundenAusbezahlt;
      metaMonatsabschluss.UeberstundenGutsch = monatsberichtTageEinzeln.UberstundenGutSchrift;
      metaMonatsabschluss.UeberstundenReduz = monatsberichtTageEinzeln.UeberstundenReduzierung;
      metaMonatsabschluss.UeberstundenAbfeAZ = monatsberichtTageEinzeln.UeberstundenGenommen;
      metaMonatsabschluss.UeberstundenAusZuschlageTax = monatsberichtTageEinzeln.UeberstundenAusZuschlageTax;
      metaMonatsabschluss.UeberstundenAusZuschlageTaxFree = monatsberichtTageEinzeln.UeberstundenAusZuschlageTaxFree;
      metaMonatsabschluss.ZuschlageBezahlenTax = monatsberichtTageEinzeln.ZuschlageZahlungTax;
      metaMonatsabschluss.ZuschlageBezahlenTaxFree = monatsberichtTageEinzeln.ZuschlageZahlungTaxFree;
      // The vacation statistics use the last day of the closed month as due date: monat is the
      // first day here, so the first of February plus one month minus one day gives the last day
      // of February.
      VacationYearStatistics latestUrlaubsJahrStatistik = SingletoneUM4.Instance.am.GetVacationYearStatisticsForUserWithID(mitarbeiter.ID, monat.Year, monat.AddMonths(1).AddDays(-1.0), false);
      // When no vacation year exists for the employee yet, one is created for the year and the
      // query is run again; if it still returns nothing, the vacation fields of the meta record
      // stay unset.
      if (latestUrlaubsJahrStatistik == null)
      {
        AbsenceUser loggedUser = SingletoneUM4.Instance.am.GetUser(mitarbeiter.ID, true);
        bool contingentChanged = false;
        SingletoneUM4.Instance.am.EnsureVacationYearForUser(loggedUser, monat.Year, ref contingentChanged);
        latestUrlaubsJahrStatistik = SingletoneUM4.Instance.am.GetVacationYearStatisticsForUserWithID(mitarbeiter.ID, monat.Year, monat.AddMonths(1).AddDays(-1.0), false);
      }
      if (latestUrlaubsJahrStatistik != null)
      {
        metaMonatsabschluss.UrlaubRestVorjahr = latestUrlaubsJahrStatistik.CarriedLeave;
        metaMonatsabschluss.UrlaubJahr = latestUrlaubsJahrStatistik.AnnualLeave;
        metaMonatsabschluss.UrlaubSonder = latestUrlaubsJahrStatistik.SpecialLeave;
        metaMonatsabschluss.UrlaubGenehmigtAkt = latestUrlaubsJahrStatistik.LeaveSubstractionsApprovedUptoDueDate;
        metaMonatsabschluss.UrlaubGenehmigtRest = latestUrlaubsJahrStatistik.LeaveSubstractionsApprovedAfterDueDate;
        metaMonatsabschluss.UrlaubBeantragt = latestUrlaubsJahrStatistik.LeaveSubtractionsRequested;
        metaMonatsabschluss.UrlaubGesamtanspruch = latestUrlaubsJahrStatistik.LeaveEntitlement;
        metaMonatsabschluss.UrlaubRest = latestUrlaubsJahrStatistik.LeaveRemaining;
      }
      // The surcharges passed in by the caller are merged into the report's surcharge values
      // before all values are written with the closing.
      monatsberichtTageEinzeln.ZuschlagWerte.ValueMonatChange(monatsZuschlage);
      // A result of -1 from the save means the meta record could not be stored, and it is reported
      // as an exception with that message key.
      if (SingletonBusinessFacade.Instance.MonatsabschlussProTagSpeichern(list, metaMonatsabschluss, monatsberichtTageEinzeln.ZuschlagWerte.GetAllValues()) == -1)
        throw new Evrolor.Zeiterfassung.Data.Exceptions.SystemException("FehlerDBSetMonatsabschlussMeta");
    }
    catch (Exception ex)
    {
      throw ex;
    }
  }

  /// <summary>
  /// Builds the short note code for a report day, joining the parts with " | ". For example, a
  /// holiday with no planned work gives "W | F", and a correction booking on a working day gives
  /// "B".
  /// </summary>
  public static string GetHinweis(AuswertungMonatsberichtTagDto tag, Zeitbuchung zeitbuchung = null)
  {
    // A note already set on the day takes precedence, and the codes below are then not built.
    if (tag != null && tag.dayHinweis != null)
      return tag.dayHinweis;
    string hinweis = "";
    bool hatEintrag = false;
    if (tag != null && tag.keineArbeitszeitGeplant)
    {
      hinweis += "W";
      hatEintrag = true;
    }
    if (zeitbuchung != null && zeitbuchung.korrekturbuchung)
    {
      if (hatEintrag)
        hinweis += " | ";
      hinweis += "B";
      hatEintrag = true;
    }
    // Without a day only the correction code can be set, so the method returns here before any day
    // data is read.
    if (tag == null)
      return hinweis;
    if (tag.IsFeiertag)
    {
      if (hatEintrag)
        hinweis += " | ";
      hinweis += "F";
      hatEintrag = true;
    }
    if (tag.abwesenheit)
    {
      // The general absence code "A" is left out on holidays and days without planned work, since
      // "F" or "W" already marks those days; the short names of the absence types are still added.
      if (!tag.IsFeiertag && !tag.keineArbeitszeitGeplant)
      {
        if (hatEintrag)
          hinweis += " | ";
        hinweis += "A";
        hatEintrag = true;
      }
      List<int> typList = new List<int>();
      foreach (CalendarEntry calendarEntry in tag.CalendarEntrysDaten.AbwEintraege(tag.tagesdatum))
      {
        int t = calendarEntry.Type.ID;
        // Each absence type appears once, even when several entries of the same type fall on the
        // day.
        if (!typList.Exists((Predicate<int>) (g => g == t)))
        {
          if (hatEintrag)
            hinweis += " | ";
          hinweis += calendarEntry.Type.ShortName;
          typList.Add(t);
          hatEintrag = true;
        }
      }
    }
    List<int> typList1 = new List<int>();
    foreach (CalendarEntry calendarEntry in tag.CalendarEntrysDaten.AnwEintraege(tag.tagesdatum))
    {
      // Presence entries are listed unless they are surcharge entries. Credit and reduction
      // entries are listed only when they change overtime by a nonzero number of minutes, so a
      // credit of 0 minutes adds no code.
      if ((!calendarEntry.Type.IstGutSchrift && !calendarEntry.Type.IstReduzierung || calendarEntry.OverTimeMinutes != 0) && !calendarEntry.Type.IstZuschlageEntry)
      {
        int t = calendarEntry.Type.ID;
        if (!typList1.Exists((Predicate<int>) (g => g == t)))
        {
          if (hatEintrag)
            hinweis += " | ";
          hinweis += calendarEntry.Type.ShortName;
          typList1.Add(t);
          hatEintrag = true;
        }
      }
    }
    return hinweis;
  }

  /// <summary>
  /// Stores the meta record first because its returned number is the key for the day rows and
  /// surcharge rows; on -1 nothing else is written and -1 goes back to the caller.
  /// </summary>
  public static int MonatsabschlussProTagSpeichern(
    List<ZeitbuchungMonatsabschluss> zeitbuchungMonatsabschluss,
    MetaZeitbuchungMonatsabschluss metaZeitbuchungMonatsabschluss,
    List<ZuschlagProTag> zuschlageAll,
    ulong loggedId)
  {
    int monatsabschlussNoTrans = UeberstundenDB.SetMonatsabschlussMeta(metaZeitbuchungMonatsabschluss, loggedId);
    if (monatsabschlussNoTrans == -1)
      return monatsabschlussNoTrans;
    UeberstundenDB.SetMonatsabschlussProTag(zeitbuchungMonatsabschluss, (long) monatsabschlussNoTrans);
    UeberstundenDB.MonatsabschlussZuschlageProTagSpeichern((long) monatsabschlussNoTrans, zuschlageAll);
    return monatsabschlussNoTrans;
  }

  /// <summary>
  /// Reopens the month only when it is closed, but always rebuilds the shadow balance from that
  /// month on, so the balances are refreshed even when no release was written.
  /// </summary>
  public static void MonatsfreigabeSpeichern(ulong mitarbeiterId, System.DateTime monat, string kommentar)
  {
    if (UeberstundenService.IsMonatAbgeschlossen(mitarbeiterId, monat))
      UeberstundenDB.MonatFreigeben(mitarbeiterId, monat, kommentar, SingletoneUM4.Instance.am.LoggedUser.ID);
    UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(mitarbeiterId, new DateTime?(monat));
  }

  /// <summary>
  /// Searches back month by month, for at most 120 months, from date for the last closed month, and
  /// returns the first day of the month after it. The search starts at the later of global and
  /// employee activation; without active time recording the current time is returned.
  /// </summary>
  public static System.DateTime Test_Temp(long mitarbeiterId, System.DateTime date)
  {
    MitarbeiterEinstellungen mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen((ulong) mitarbeiterId, false);
    if (!mitarbeiterEinstellungen.ZeiterfassungAktiv || !mitarbeiterEinstellungen.ZeiterfassungAktivSeit.HasValue)
      return System.DateTime.Now;
    System.DateTime startDatum = DateTimeUtil.Clone(GlobalCache.Instance.zeAktivierung).Value.Date;
    if (mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.Date > startDatum)
      startDatum = mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.Date;
    int monate = 1;
    bool vorStart = false;
    // Example: for a date in June with May open and April closed, the loop stops at monate 2 and
    // the result is the first of May; when no month is closed within 120 months, the loop ends
    // with monate 121.
    for (; monate <= 120; ++monate)
    {
      System.DateTime vorMonat = date.AddMonths(-monate);
      if (vorMonat < startDatum)
      {
        vorStart = true;
        break;
      }
      if (UeberstundenService.IsMonatAbgeschlossen((ulong) mitarbeiterId, vorMonat))
        break;
    }
    System.DateTime ergebnis;
    if (vorStart)
    {
      ergebnis = startDatum;
    }
    else
    {
      System.DateTime monat = date.AddMonths(-(monate - 1));
      ergebnis = new System.DateTime(monat.Year, monat.Month, 1);
    }
    // The result is never earlier than the activation start, even when a closed month lies before
    // it.
    return ergebnis >= startDatum ? ergebnis : startDatum;
  }

  /// <summary>
  /// Gives the last closed month, capped at date, and falls back to the activation start when no
  /// month is closed or the closed month lies before that start; without active time recording the
  /// current time is returned.
  /// </summary>
  public static DateTime GetLetztenAbgeschlossenenMonatVorDemTag(long mitarbeiterId, System.DateTime date)
  {
    MitarbeiterEinstellungen mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen((ulong) mitarbeiterId, false);
    if (!mitarbeiterEinstellungen.ZeiterfassungAktiv)
      return System.DateTime.Now;
    DateTimeOffset? nullable = mitarbeiterEinstellungen.ZeiterfassungAktivSeit;
    if (!nullable.HasValue)
      return System.DateTime.Now;
    // The start date is the later of the global and the employee's activation date.
    System.DateTime date1 = DateTimeUtil.Clone(GlobalCache.Instance.zeAktivierung).Value.Date;
    nullable = mitarbeiterEinstellungen.ZeiterfassungAktivSeit;
    if (nullable.Value.Date > date1)
    {
      nullable = mitarbeiterEinstellungen.ZeiterfassungAktivSeit;
      date1 = nullable.Value.Date;
    }
    DateTime? abgeschlossenenMonat = UeberstundenService.GetLetztenAbgeschlossenenMonat(MitarbeiterService.GetMitarbeiter((ulong) mitarbeiterId));
    if (!abgeschlossenenMonat.HasValue)
      return date1;
    if (abgeschlossenenMonat.Value < date1)
      return date1;
    return abgeschlossenenMonat.Value <= date ? abgeschlossenenMonat.Value : date;
  }

  public static void SetKontostandSchattenArbeitszeit(long mitarbeiterId, System.DateTime monat, System.TimeSpan stand) => UeberstundenDB.SetSchattenArbeitszeitsaldo(mitarbeiterId, monat, stand);

  /// <summary>
  /// Reacts to a calendar entry whose status is approval, cancelation, change or deletion by
  /// rebuilding the shadow balance; nothing happens while time recording is globally off.
  /// </summary>
  public static void SchattenArbeitszeitsaldoNachCalEntry(CalendarEntry calEntry)
  {
    if (!GlobalCache.Instance.zeAktiv)
      return;
    if (calEntry.ActualStatus == "APPROVAL" || calEntry.ActualStatus == "CANCELATION" || calEntry.ActualStatus == "CHANGE" || calEntry.ActualStatus == "DELETION")
    {
      // A recalculation date earlier than the entry start wins, so a change that moved the entry
      // to a later date also rebuilds the months of its old position.
      if (calEntry.DateForReCalculation.HasValue && calEntry.DateForReCalculation.Value.Date < calEntry.EntryStart.Date)
      {
        UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(calEntry.User.ID, new DateTime?(calEntry.DateForReCalculation.Value.Date));
        return;
      }
      UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen(calEntry.User.ID, new DateTime?(calEntry.EntryStart));
    }
  }

  /// <summary>
  /// Keeps the shadow overtime data up to date from startDate on. Without a start date it begins at
  /// the first open month and first deletes the shadow overtime entries from there on.
  /// </summary>
  public static void SchattenArbeitszeitsaldoNachBedarfPflegen(
    ulong mitarbeiterId,
    DateTime? startDate = null)
  {
    if (!startDate.HasValue)
    {
      startDate = new DateTime?(UeberstundenService.GetErsteNichtAbgeschlossenenMonat(mitarbeiterId));
      UeberstundenDB.LoeschenTimeShadowUeberstundenEintrage(mitarbeiterId, startDate.Value);
    }
    // Only months before the current one are flagged for recalculation; NeedRecalculation likewise
    // only considers past months.
    if (DateTimeUtil.IsMonthLess(startDate.Value, System.DateTime.Now.Date))
      UeberstundenDB.SetNeedRecalculation(mitarbeiterId, startDate.Value);
    // A resave of the overtime shadow is always queued for the employee, recorded under the
    // logged-in user, even when no month was flagged.
    SyncManager.UpdateSyncObject(new SyncObject()
    {
      SyncTyp = SyncTypEnum.ResaveOvertimeShadow,
      UserId = mitarbeiterId
    }, SingletoneUM4.Instance.am.LoggedUser.ID);
  }

  public static int GetStandardkontoAnzahl(ulong mitarbeiterId, DateTimeOffset ZeiterfassungAktivSeit) => UeberstundenDB.GetStandardkontoAnzahl(mitarbeiterId, ZeiterfassungAktivSeit);

  /// <summary>
  /// The stored flag is read only when DateTimeUtil.IsMonthLessOrSame(today, monat) is false, which
  /// matches the past-month rule used when the flag is set.
  /// </summary>
  public static bool NeedRecalculation(ulong mitarbeiterId, System.DateTime monat)
  {
    return !DateTimeUtil.IsMonthLessOrSame(System.DateTime.Now.Date, monat) && UeberstundenDB.NeedRecalculation(mitarbeiterId, monat);
  }

  /// <summary>
  /// Returns the latest of global activation, the employee's activation (when time recording is on
  /// for the employee) and the entry date.
  /// </summary>
  public static DateTime GetStartDate(ulong mitarbeiterId)
  {
    DateTime date = GlobalCache.Instance.zeAktivierung.Date;
    AbsenceUser user = MitarbeiterService.GetUser(mitarbeiterId);
    MitarbeiterEinstellungen mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiterId, false);
    if (mitarbeiterEinstellungen.ZeiterfassungAktiv)
    {
      DateTimeOffset? nullable = mitarbeiterEinstellungen.ZeiterfassungAktivSeit;
      if (nullable.HasValue)
      {
        nullable = mitarbeiterEinstellungen.ZeiterfassungAktivSeit;
        DateTime dateTime = nullable.Value.Date;
        if (dateTime > date)
          date = dateTime;
      }
    }
    if (date < user.EntryDate)
      date = user.EntryDate;
    return date;
  }

  public static DateTime GetEndDate(ulong mitarbeiterId) => MitarbeiterService.GetUser(mitarbeiterId).RetirementDate;

  /// <summary>
  /// Returns the first month still open, but never a date earlier than the global activation, the
  /// employee's activation or the entry date. A database month before that bound is replaced by the
  /// bound, and without active time recording today's date is returned.
  /// </summary>
  public static DateTime GetErsteNichtAbgeschlossenenMonat(ulong mitarbeiterId)
  {
    MitarbeiterEinstellungen mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiterId, false);
    if (!mitarbeiterEinstellungen.ZeiterfassungAktiv || !mitarbeiterEinstellungen.ZeiterfassungAktivSeit.HasValue)
      return System.DateTime.Now.Date;
    Mitarbeiter mitarbeiter = MitarbeiterService.GetMitarbeiter(mitarbeiterId);
    DateTime dateTime = GlobalCache.Instance.zeAktivierung.Date;
    if (mitarbeiterEinstellungen.ZeiterfassungAktiv)
    {
      if (dateTime < mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.Date)
        dateTime = mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.Date;
    }
    if (mitarbeiter.EntryDate.HasValue)
    {
      if (dateTime < mitarbeiter.EntryDate.Value)
        dateTime = mitarbeiter.EntryDate.Value;
    }
    DateTime? erstenNichtAbgeschlossenenMonat = UeberstundenDB.GetErsteNichtAbgeschlossenenMonat(mitarbeiterId);
    if (erstenNichtAbgeschlossenenMonat.HasValue && erstenNichtAbgeschlossenenMonat.Value >= dateTime)
      return erstenNichtAbgeschlossenenMonat.Value;
    return dateTime;
  }

  /// <summary>
  /// Reads the last closed month from the V2 store, falling back to the older store. The month is
  /// dropped when the employee entered or time recording was activated after its last day: with
  /// March closed and entry in April, the result is null.
  /// </summary>
  public static DateTime? GetLetztenAbgeschlossenenMonat(Mitarbeiter user)
  {
    DateTime? abgeschlossenenMonatV2 = UeberstundenDB.GetLetztenAbgeschlossenenMonatV2(user.ID);
    if (!abgeschlossenenMonatV2.HasValue)
      abgeschlossenenMonatV2 = UeberstundenDB.GetLetztenAbgeschlossenenMonat(user.ID);
    if (abgeschlossenenMonatV2.HasValue)
    {
      DateTime? entryDate = user.EntryDate;
      DateTime lastDayOfMonth = DateTimeUtil.GetLastDayOfMonth(abgeschlossenenMonatV2.Value.Date);
      if (entryDate.HasValue && entryDate.Value > lastDayOfMonth)
        return new DateTime?();
      MitarbeiterEinstellungen mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(user.ID, false);
      if (mitarbeiterEinstellungen.ZeiterfassungAktivSeit.HasValue && mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.Date > lastDayOfMonth)
        return new DateTime?();
    }
    return abgeschlossenenMonatV2;
  }
}
}
