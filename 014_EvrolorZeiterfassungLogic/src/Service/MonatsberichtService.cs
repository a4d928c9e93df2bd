using System;
using System.Collections.Generic;
using Stimulsoft.Report;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Database;
using Stimulsoft.Report.Export;
using EvroLor.Utils;
using Evrolor.Common;
using EvroLor.UserManagement;
using OrganisationalUnit = EvroLor.UserManagement.OrganisationalUnit;
using Evrolor.Common.Core;
using System.Data;
using Evrolor.Zeiterfassung.Data.Auswertungen;
using Evrolor.Zeiterfassung.Data.Overtime;
using EvroLor.Utils.Data;
using Evrolor.Common.Core.Zeiterfassung.Berichte;
using System.IO;
using System.Collections.ObjectModel;
using System.Linq;
using System.Globalization;
using System.Text;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    /// <summary>
    /// All members are static, so the class is used without instances. The string constants below
    /// are the column names of the DataTables handed to the report templates; the templates bind
    /// fields by name, so renaming a constant changes which column a template sees.
    /// </summary>
    public class MonatsberichtService : BerichtConst
    {
        /// <summary>
        /// Monatsberichtspalten
        /// </summary>
        private const string MOB_SPALTE_KW = "kw";

        /// <summary>
        /// Monatsberichtsmetadatenspalten
        /// </summary>
        private const string MOB_METADATEN_MAID = "mitarbeiterId";

        private const string MOB_METADATEN_NAME = "name";

        private const string MOB_METADATEN_MONAT = "monat";

        private const string MOB_METADATEN_PERSONALNUMMER = "personalnummer";

        private const string MOB_METADATEN_ABTEILUNG = "abteilung";

        private const string MOB_METADATEN_ISTAZ = "istArbeitszeit";

        private const string MOB_METADATEN_IST_STUNDEN = "istStunden";

        /// <summary>
        /// Unlike the other column names, this one is public, so code outside the class can refer
        /// to the minutes column of the metadata table.
        /// </summary>
        public const string MOB_METADATEN_IST_MINUTEN = "istMinuten";

        private const string MOB_METADATEN_IST_SEKUNDEN = "istSekunden";

        private const string MOB_METADATEN_SOLLAZ = "sollArbeitszeit";

        private const string MOB_METADATEN_SOLL_STUNDEN = "sollStunden";

        private const string MOB_METADATEN_SOLL_MINUTEN = "sollMinuten";

        private const string MOB_METADATEN_SOLL_SEKUNDEN = "sollSekunden";

        private const string MOB_METADATEN_DIFFAZ = "diffArbeitszeit";

        private const string MOB_METADATEN_DIFF_STUNDEN = "diffStunden";

        private const string MOB_METADATEN_DIFF_MINUTEN = "diffMinuten";

        private const string MOB_METADATEN_DIFF_SEKUNDEN = "diffSekunden";

        /// <summary>
        /// Receives MonatsAllWerte.AnzahlFeiertage, the holiday count that the day loop accumulates
        /// by reference.
        /// </summary>
        private const string MOB_METADATEN_FEIERTAGE = "feiertage";

        private const string MOB_METADATEN_AUTOM_PAUSENABZUEGE = "automPausenabzuege";

        /// <summary>
        /// Holds the month's pause time in minutes as a double, taken from
        /// MonatsAllWerte.Pausenzeit after rounding to whole minutes.
        /// </summary>
        private const string MOB_METADATEN_MONAT_PAUSE = "monatPauseZeit";

        private const string MOB_METADATEN_ABW_TAGE = "abwesenheitTage";

        private const string MOB_METADATEN_UEBERSTUNDEN_UEBERTRAG = "ueberstundenUebertrag";

        /// <summary>
        /// Filled with the employee's forfeiture threshold in hours as read from the employee
        /// settings, not with an amount that actually lapsed this month.
        /// </summary>
        private const string MOB_METADATEN_UEBERSTUNDEN_VERFALL = "ueberstundenVerfall";

        private const string MOB_METADATEN_UEBERSTUNDEN_MAX = "ueberstundenMax";

        private const string MOB_METADATEN_UEBERSTUNDENKONTO_MAX = "ueberstundenKontoMax";

        private const string MOB_METADATEN_UEBERSTUNDEN_AKT = "ueberstundenAkt";

        private const string MOB_METADATEN_UEBERSTUNDEN_AKT_ABGESCHLOSSEN = "ueberstundenAktAbgeschlossen";

        private const string MOB_METADATEN_UEBERSTUNDEN_NACH_VERFALL = "ueberstundenNachVerfall";

        /// <summary>
        /// Boolean flag of the monthly cap; the capped amount in the next-but-two column is written
        /// only when this flag is true.
        /// </summary>
        private const string MOB_METADATEN_UEBERSTUNDEN_IST_KAPPUNG = "ueberstundenIstGekappt";

        private const string MOB_METADATEN_UEBERSTUNDENKONTO_IST_KAPPUNG = "ueberstundenKontoIstGekappt";

        private const string MOB_METADATEN_UEBERSTUNDENKONTO_KAPPUNG_REST = "ueberstundenKontoGekapptRest";

        private const string MOB_METADATEN_UEBERSTUNDEN_GEKAPPT = "ueberstundenGekappt";

        private const string MOB_METADATEN_UEBERSTUNDEN_IST_VERFALL = "ueberstundenIstVerfallen";

        private const string MOB_METADATEN_UEBERSTUNDEN_AKT_MONAT = "ueberstundenAktMonat";

        private const string MOB_METADATEN_UEBERSTUNDENKONTO_SONDERKONTO_ALT = "ueberstundenSonderkontostandVormonat";

        private const string MOB_METADATEN_UEBERSTUNDENKONTO_SONDERKONTO_NEU = "ueberstundenSonderkontostandAktuell";

        /// <summary>
        /// The vacation columns from here on are filled from the vacation-year statistics fetched
        /// in getPfadDesPDFMonatsberichts; if no statistics can be obtained they stay DBNull.
        /// </summary>
        private const string MOB_METADATEN_URLAUB_REST_VORJAHR = "urlaubVorjahr";

        private const string MOB_METADATEN_URLAUB_JAHR = "urlaubJahr";

        private const string MOB_METADATEN_URLAUB_SONDER = "urlaubSonder";

        private const string MOB_METADATEN_URLAUB_GENEHMIGT_AKT = "urlaubGenehmigtAkt";

        private const string MOB_METADATEN_URLAUB_GENEHMIGT_REST = "urlaubGenehmigtRest";

        /// <summary>
        /// Despite the metadata prefix this is a column of the per-day data table: it carries the
        /// day's summed surcharge value on the first row of each day.
        /// </summary>
        private const string MOB_METADATEN_ZUSCHLAGE_OF_TAG = "zuschlageOfTag";

        /// <summary>
        /// Metadata column for the intermediate balance computed as monthly difference plus
        /// withdrawn hours minus forfeiture threshold.
        /// </summary>
        private const string MOB_METADATEN_ZWISCHEN_SALDOG = "zwischensaldo";

        private const string MOB_METADATEN_URLAUB_BEANTRAGT_NOCH_NICHT_GENEHMIGT = "urlaubBeantragtNochNichtGenehmigt";

        private const string MOB_METADATEN_URLAUB_GESAMTANSPRUCH = "urlaubGesamtanspruch";

        private const string MOB_METADATEN_URLAUB_REST = "urlaubRest";

        /// <summary>
        /// Written only when the month is closed; for an open month the flag stays DBNull and the
        /// date column is set to null.
        /// </summary>
        private const string MOB_METADATEN_IST_ABGESCHLOSSEN = "abgeschlossen";

        private const string MOB_METADATEN_ABGESCHLOSSEN_AM = "abgeschlossenAm";

        private const string MOB_METADATEN_UEBERSTUNDEN_IST_AUSZ_ARBEITSZEIT = "istEntnAuszArbeitszeit";

        private const string MOB_METADATEN_UEBERSTUNDEN_IST_ABFE_ARBEITSZEIT = "istEntnAbfeArbeitszeit";

        private const string MOB_METADATEN_UEBERSTUNDEN_AUSZ_ARBEITSZEIT = "entnAuszArbeitszeit";

        private const string MOB_METADATEN_UEBERSTUNDEN_ABFE_ARBEITSZEIT = "entnAbfeArbeitszeit";

        private const string MOB_METADATEN_UEBERSTUNDEN_ENTN_ARBEITSZEIT = "entnArbeitszeit";

        private const string MOB_METADATEN_UEBERSTUNDEN_GUT_SCHRIFT = "entnGutSchrift";

        private const string MOB_METADATEN_UEBERSTUNDEN_REDUZIERUNG = "entnReduzierung";

        private const string MOB_METADATEN_UEBERSTUNDEN_AUS_ZUSCHLAGE_TAX = "entnAusZuschlaheTax";

        private const string MOB_METADATEN_UEBERSTUNDEN_AUS_ZUSCHLAGE_TAX_FREE = "entnAusZuschlaheTaxFree";

        private const string MOB_METADATEN_UEBERSTUNDEN_AUSZ_STDKONTO = "entnAuszStandardkonto";

        private const string MOB_METADATEN_UEBERSTUNDEN_ABFE_STDKONTO = "entnAbfeStandardkonto";

        private const string MOB_METADATEN_UEBERSTUNDEN_ENTN_STDKONTO = "entnStandardkonto";

        private const string MOB_METADATEN_UEBERSTUNDEN_AUSZ_SONKONTO = "entnAuszSonderkonto";

        private const string MOB_METADATEN_UEBERSTUNDEN_ABFE_SONKONTO = "entnAbfeSonderkonto";

        private const string MOB_METADATEN_UEBERSTUNDEN_ENTN_SONKONTO = "entnSonderkonto";

        /// <summary>
        /// Jahresverlauf - Spalten
        /// </summary>
        private const string JAHRESVERLAUF_ZEITPUNKT = "zeitpunkt";

        private const string JAHRESVERLAUF_ZEITPUNKT_FORMATIERT = "zeitpunktString";

        private const string JAHRESVERLAUF_KONTOSTAND_STND = "kostostandStandard";

        private const string JAHRESVERLAUF_KONTOSTAND_SNDR = "kostostandSonder";

        /// <summary>
        /// Jahresverlauf - Metadatenspalten, nur einmal gefüllt (aktuell)
        /// </summary>
        private const string JAHRESVERLAUF_METADATEN_MITARBEITERNAME = "MITARBEITERNAME";

        /// <summary>
        /// The upper-case names below belong to the metadata table of the yearly balance report and
        /// are separate from the monthly report's metadata names.
        /// </summary>
        private const string JAHRESVERLAUF_METADATEN_ABTEILUNG = "ABTEILUNG";

        private const string JAHRESVERLAUF_METADATEN_PERSONALNUMMER = "PERSONALNUMMER";

        private const string JAHRESVERLAUF_METADATEN_JAHR = "JAHR";

        /// <summary>
        /// Label columns of the surcharge block; they get texts only when surcharges are shown and
        /// empty strings otherwise.
        /// </summary>
        private const string ZUSCHLAGE_LBL = "ZuschlageLbl";

        private const string IST_INDUSTRIE_ZEIT = "IstIndustrieZeit";

        /// <summary>
        /// Carries the locale identifier into the metadata tables so the template can format values
        /// for that culture.
        /// </summary>
        private const string CULTURE_LCID = "CultureLCID";

        /// <summary>
        /// Extrahiert den voreingestellten Uebertrag eines Mitarbeiters
        /// </summary>
        /// <param name="mitarbeiter">Obertrag eines bestimmten Mitarbeiters</param>
        /// <param name="monat">Monat des Monatsberichts</param>
        /// <returns>Obertag eines bestimmten Mitarbeiters</returns>
        private static double? GetUeberstundenUebertrag(Mitarbeiter mitarbeiter, DateTime monat)
        {
            DateTime vorMonat;
            MitarbeiterEinstellungen ueberEinst;
            DateTime tageZ;
            double? ueUeberstundenAkt;

            // The carry-over into a month is the balance at the end of the previous month, so
            // every lookup below is keyed by vorMonat, which keeps the day part of monat.
            vorMonat = monat.AddMonths(-1);
            ueberEinst = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiter.ID);

            // The start of tracking is the latest of three dates: the global activation date, the
            // employee's own activation date (only when tracking is switched on for them) and the
            // entry date. Example: global start on the 15th of one year, employee active since the
            // 10th of June a year later, entry on the 1st of May of that later year: the result is
            // the June date, then moved to the 1st of June.
            tageZ = GlobalCache.Instance.zeAktivierung.Date;
            if (ueberEinst.ZeiterfassungAktiv)
            {
                if (ueberEinst.ZeiterfassungAktivSeit.HasValue)
                {
                    var tageKonkreterMA = ueberEinst.ZeiterfassungAktivSeit.Value.Date;
                    if (tageKonkreterMA > tageZ)
                    {
                        tageZ = tageKonkreterMA;
                    }
                }
            }

            if (mitarbeiter.EntryDate != null)
            {
                if(tageZ < mitarbeiter.EntryDate.Value)
                {
                    tageZ = mitarbeiter.EntryDate.Value;
                }
            }
            // Truncating to the first of the month lets the comparisons below treat any day of the
            // start month as inside the tracked period.
            tageZ = DateTimeUtil.GetFirstDayOfMonth(tageZ);

            // Reset so that a month before the start, which none of the lookups reach, yields
            // null.
            ueUeberstundenAkt = null;
            // First choice for a tracked previous month is the stored current overtime value from
            // UeberstundenService.GetUeberstundenAkt.
            if (vorMonat >= tageZ)
            {
                ueUeberstundenAkt = UeberstundenService.GetUeberstundenAkt(mitarbeiter.ID, vorMonat);
                if (ueUeberstundenAkt != null && ueUeberstundenAkt.HasValue)
                {
                    return ueUeberstundenAkt.Value;
                }
            }

            // This window reaches one month further back than the others, so for the first tracked
            // month the month just before it can still supply an account balance. Example: start
            // month June, report month June, vorMonat May: May is not tracked, but May is at least
            // tageZ minus one month, so the balance lookup runs.
            if (vorMonat >= tageZ.AddMonths(-1))
            {
                ueUeberstundenAkt = UeberstundenService.GetUeberstundenkontoStand((long)mitarbeiter.ID, vorMonat);
                if (ueUeberstundenAkt != null && ueUeberstundenAkt.HasValue)
                {
                    return ueUeberstundenAkt;
                }
            }

            // Last resort for tracked months only: the open-month balance. When this also gives
            // nothing, null is returned and callers substitute 0 and may flag a recalculation.
            if (vorMonat >= tageZ)
            {
                ueUeberstundenAkt = UeberstundenService.GetOffeneMonatsStand((long)mitarbeiter.ID, vorMonat);
            }

            return ueUeberstundenAkt;
        }

        /// <summary>
        /// Wenden nur im Monatsbericht-I-POTI-Task verwendet! Ich suche nur Calendarzeiteneintraege fuer einzelne Tag (kein ganzen Monat braucht)
        /// </summary>
        /// <param name="mitarbeiterId">Mitarbeiter ID</param>
        /// <param name="monat">nur jahr und monat sollten darin belegt werden, tag ignoriert</param>
        /// <param name="isNurAbschlussdatum"></param>
        public static MonatsAllWerte getMonatsberichtTageEinzeln(ulong mitarbeiterId, DateTime monat, bool isNurAbschlussdatum = false)
        {
            // Convenience overload: looks the employee up by ID, skips surcharges and starts with
            // fresh cancel and "new values" flags that the caller never sees. If the lookup yields
            // null, the main overload returns null.
            bool isZuschlagNeed = false;
            Mitarbeiter mitarbeiter = MitarbeiterService.GetMitarbeiter(mitarbeiterId);
            bool isWorkerCancel = false;
            bool isHatNeueWerte = false;
            return getMonatsberichtTageEinzeln(mitarbeiter, monat, isNurAbschlussdatum, isZuschlagNeed, ref isWorkerCancel, ref isHatNeueWerte);
        }

        /// <summary>
        /// Main computation. isNurAbschlussdatum asks only for the closing date; isWorkerCancel is
        /// checked before each day and after the recursive call, so setting it from outside stops
        /// the work early; isHatNeueWerte is set whenever a nested month saved a new shadow
        /// balance. standardkontoAktuellFurTest is non-null only in recursive calls and holds the
        /// balance the following month used as its carry-over; the month compares its own
        /// recomputed end balance against it.
        /// </summary>
        public static MonatsAllWerte getMonatsberichtTageEinzeln(Mitarbeiter mitarbeiter, DateTime monat, bool isNurAbschlussdatum, 
            bool isZuschlagNeed, ref bool isWorkerCancel, ref bool isHatNeueWerte, bool isBericht = false, double? standardkontoAktuellFurTest = null)
        {
            //wenns vorhanden, returnen wir diese werte
            MonatsAllWerte retWerte = null;
            // A missing employee yields null instead of an empty result, so callers must check for
            // null.
            if (mitarbeiter == null)
            {
                return retWerte;
            }
            // The newer closing scheme is checked first; months closed under the older scheme are
            // recognised further down by the presence of stored forfeiture data.
            bool istMonatAbgeschlossen = UeberstundenService.IsMonatAbgeschlossenV2(mitarbeiter.ID, monat);

            //Bereich Monatsabschluss - Werte holen - Bereich Monatsabschluss
            if (istMonatAbgeschlossen)
            {
                // The ID is -1 when no snapshot header exists; in that case retWerte stays null
                // and the code falls through to the live calculation below.
                var (monatsabschlussMeta, idMonatsabschlussMeta) = UeberstundenService.GetMonatsabschlussMeta(mitarbeiter.ID, monat);
                if (idMonatsabschlussMeta != -1)
                {
                    if (isNurAbschlussdatum)
                    {
                        // Only the closing date is wanted, so no per-day snapshot rows are loaded.
                        retWerte = new MonatsAllWerte(monatsabschlussMeta.AbschlussDatum);
                    }
                    else
                    {
                        List<ZeitbuchungMonatsabschluss> monatsabschlussProTag = UeberstundenDB.GetMonatsabschlussProTag(idMonatsabschlussMeta);
                        // When the header exists but has no day rows, the else branch releases the
                        // month again with the logged-in user as actor, and because retWerte stays
                        // null the live calculation below then runs for the now open month.
                        if (monatsabschlussProTag != null && monatsabschlussProTag.Count > 0)
                        {
                            List<ZuschlagProTag> zuschlagProTag = new List<ZuschlagProTag>();
                            // Surcharge rows are loaded when the header's flag is true or unset;
                            // only an explicit false skips them and leaves an empty list.
                            if (monatsabschlussMeta.IsZuschlagAktiv != null)
                            {
                                if (monatsabschlussMeta.IsZuschlagAktiv.Value)
                                {
                                    zuschlagProTag = UeberstundenDB.GetZuschageProTag(idMonatsabschlussMeta);
                                }
                            }
                            else
                            {
                                zuschlagProTag = UeberstundenDB.GetZuschageProTag(idMonatsabschlussMeta);
                            }
                            
                            // The surcharge balances at the end of the previous month come back as
                            // a pair, Key taxed and Value tax-free; a null result leaves both at
                            // zero.
                            var nullabl = SingletonBusinessFacade.Instance.GetZuschlagSaldo(mitarbeiter.ID, monat.AddMonths(-1));
                            TimeSpan timeSpanZuschlage = new TimeSpan();
                            TimeSpan timeSpanZuschlageFree = new TimeSpan();
                            if (nullabl != null)
                            {
                                timeSpanZuschlage = nullabl.Value.Key;
                                timeSpanZuschlageFree = nullabl.Value.Value;
                            }
                            retWerte = new MonatsAllWerte(monatsabschlussMeta, monatsabschlussProTag, zuschlagProTag, timeSpanZuschlage, timeSpanZuschlageFree);
                            // Even for a closed month the carry-over is looked up again from the
                            // account rather than taken from the snapshot.
                            double? ueberstundenUebertrag = GetUeberstundenUebertrag(mitarbeiter, monat);

                            if (ueberstundenUebertrag.HasValue)
                            {
                                retWerte.UeberstundenUebertrag = ueberstundenUebertrag.Value;
                            }
                            else
                            {
                                retWerte.UeberstundenUebertrag = 0;
                                if (!istMonatAbgeschlossen)
                                {
                                    retWerte.NeedRecalculation = true;
                                }
                            }

                            // Derived overtime figures are recomputed from the values set above,
                            // so the carry-over must be assigned before this call.
                            retWerte.VerfallenDatenBerechnung(istMonatAbgeschlossen);
                        }
                        else
                        {
                            // Monat freigeben nur wenn öffnen aus der Monatsübersicht
                            Evrolor.Zeiterfassung.Database.UeberstundenDB.MonatFreigeben(mitarbeiter.ID, monat, "Fehler", Evrolor.Zeiterfassung.Database.SingletoneUM4.Instance.am.LoggedUser.ID);
                        }
                    }
                }
                // Reached with null when the header is missing or the snapshot was empty; that
                // case skips this block and continues with the live calculation.
                if (retWerte != null)
                {
                    if (retWerte.ZuschlagWerte == null)
                    {
                        retWerte.ZuschlagWerte = new ZuschlagWerte(mitarbeiter.ID, monat.Year, monat.Month);
                    }

                    // The overall surcharge balances are taken for the current calendar month, not
                    // the report month, so a report for an earlier month shows today's running
                    // totals.
                    var startDateZuschlag = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                    var nulla = SingletonBusinessFacade.Instance.GetZuschlagSaldo(mitarbeiter.ID, startDateZuschlag);
                    if (nulla != null)
                    {
                        retWerte.ZuschlagWerte.ZuschlageTaxGesamtSaldo = nulla.Value.Key;
                        retWerte.ZuschlagWerte.ZuschlageTaxFreeGesamtSaldo = nulla.Value.Value;
                    }else
                    {
                        retWerte.ZuschlagWerte.ZuschlageTaxGesamtSaldo = new TimeSpan();
                        retWerte.ZuschlagWerte.ZuschlageTaxFreeGesamtSaldo = new TimeSpan();
                    }

                    return retWerte;
                }
            }

            //Bereich Monatabgeschlossen vor V2 + NichtAbgeschlossen
            var dictVerfallenDaten = UeberstundenDB.GetVerfallenDaten(mitarbeiter.ID, monat);
            istMonatAbgeschlossen = dictVerfallenDaten != null;
            if (istMonatAbgeschlossen && isNurAbschlussdatum)
            {
                // For an older closed month the closing date comes from the "abgeschlossenAm"
                // entry; ToDateTimeOrDefault is used so a missing or unparsable value still yields
                // a date.
                retWerte = new MonatsAllWerte(dictVerfallenDaten.Value(MOB_METADATEN_ABGESCHLOSSEN_AM).ToDateTimeOrDefault());
                return retWerte;
            }

            var mitarbeiterfunction = SingletoneUM4.Instance.am.GetUser(mitarbeiter.ID, false, true, false, false, false, 1);
            MitarbeiterEinstellungen ueberEinst = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiter.ID);
            // The set-up time is configured in whole minutes and becomes a TimeSpan for the day
            // calculation; for example 15 gives 00:15:00.
            int ruestzeit = MitarbeiterService.GetRuestzeitDesMitarbeiters(mitarbeiter.ID);
            TimeSpan ruestzeitTS = new TimeSpan(0, ruestzeit, 0);
            List<CalendarDate> MitarbeiterFeiertage = SingletoneUM4.Instance.am.GetHolidayListOfUser(mitarbeiterfunction);
            // Every calendar day of the report month is visited by the loop below; days are then
            // filtered by start and retirement date.
            int anzahlTage = DateTime.DaysInMonth(monat.Year, monat.Month);

            List<AuswertungMonatsberichtTagDto> tagesArray = new List<AuswertungMonatsberichtTagDto>();

            // These accumulators are passed by reference into ErmittleTagesdaten, which adds each
            // day's share to them; they start at zero for every month.
            TimeSpan monatArbeitszeit = new TimeSpan();
            TimeSpan monatPausenzeit = new TimeSpan();
            TimeSpan tageInMonatSollArbeitszeit = new TimeSpan();
            TimeSpan tageInMonatDiffArbeitszeit = new TimeSpan();
            TimeSpan totalUe = new TimeSpan();
            double anzahlFeiertage = 0;
            double automPausenabzuege = 0;

            // The cutoff is the end of yesterday, down to the millisecond: a run on the 10th
            // yields the 9th at 23:59:59.999. It is handed to every day calculation.
            DateTime StichDatum = DateTime.Now.AddDays(-1);
            StichDatum = new DateTime(StichDatum.Year, StichDatum.Month, StichDatum.Day, 23, 59, 59, 999);

            //Zeiterfassungsbeginn im global und im Stammdaten werden verglichen, bei Bedarf wird Zeiterfassungsbeginn 
            //aus den Stammdaten übernommen, falls die Stammdaten keine Angabe beinhalten, wird global Zeiterfassungsbeginn verwendet, 
            //der sich in globalen Einstellungen befindet
            DateTime tageZ = GlobalCache.Instance.zeAktivierung.Date;

            if (ueberEinst.ZeiterfassungAktiv)
            {
                if (ueberEinst.ZeiterfassungAktivSeit.HasValue)
                {
                    var tageKonkreterMA = ueberEinst.ZeiterfassungAktivSeit.Value.Date;
                    if (tageKonkreterMA > tageZ)
                    {
                        tageZ = tageKonkreterMA;
                    }
                }
            }

            if (tageZ < mitarbeiterfunction.EntryDate)
            {
                tageZ = mitarbeiterfunction.EntryDate;
            }
            DateTime mitarbeiterRetirementDate;

            if (mitarbeiter.RetirementDate != null)
            {
                mitarbeiterRetirementDate = mitarbeiter.RetirementDate.Value;
            }
            else
            {
                // With no retirement date a far-future date is used so that the retirement check
                // in the loop excludes no day.
                mitarbeiterRetirementDate = new DateTime(2200, 1, 1);
            }

            bool hatVormonateErstinfoEintrag = true;
            // The first day to process is the first of the month, or the tracking start if that
            // falls later in the same month; earlier days are skipped in the loop.
            DateTime monatsanfang = DateTimeUtil.GetFirstDayOfMonth(monat);
            if (monatsanfang < tageZ)
            {
                monatsanfang = tageZ;
            }
            ZuschlagWerte zuschlagWerte = new ZuschlagWerte(mitarbeiter.ID, monat.Year, monat.Month);

            // A month entirely before the tracking start returns an empty result with no days and
            // zero surcharges, and performs no recursion or saving.
            if (monat < DateTimeUtil.GetFirstDayOfMonth(tageZ))
            {
                retWerte = new MonatsAllWerte();
                retWerte.Tage = tagesArray;
                retWerte.ZuschlagWerte = zuschlagWerte;
                return retWerte;
            }

            var lastDate = DateTimeUtil.GetLastDayOfMonth(monat);
            // The shared cache is filled with the stamps of the whole month, starting one day
            // before the first processed day; an empty list is passed as the previous-day stamps
            // so no look-back query runs.
            if (hatVormonateErstinfoEintrag)
            {
                bool isLastTagStempel = true;
                GlobalCache.Instance.TempZeitstempelCache = getZeitstempelFuerMitarbeiterUndTag(mitarbeiter.ID, monatsanfang, new List<ZeiterfassungZeitstempel>(), isLastTagStempel, true);
            }
            else
            {
                GlobalCache.Instance.TempZeitstempelCache = null;
            }

            // Calendar entries are fetched for the processed range only, from the first processed
            // day to the last day of the month, and wrapped in a per-day lookup.
            var entriesOfTday = SingletoneUM4.Instance.am.GetCalendarEntriesOfUsers(new List<AbsenceUser> { mitarbeiterfunction }, monatsanfang, lastDate, true, true, true, false, false);
            var tageskategorien = new CalendarEntrysTagesDaten(monat, entriesOfTday);

            // Starts as null and is passed by reference into each day calculation, so each day can
            // hand its stamps on to the next.
            List<ZeiterfassungZeitstempel> lastTagStempel = null;

            //wir holen uns in zuschlagWerte die Vormonatssalden aus der DB
            if (isZuschlagNeed)
            {
                var nulla = SingletonBusinessFacade.Instance.GetZuschlagSaldo(mitarbeiter.ID, monat.AddMonths(-1));
                if (nulla != null)
                {
                    zuschlagWerte.VorMonatTax = nulla.Value.Key;
                    zuschlagWerte.VorMonatTaxFree = nulla.Value.Value;
                }
            }
            for (int tag = 1; tag <= anzahlTage; tag++)
            {
                DateTime tagesdatum = new DateTime(monat.Year, monat.Month, tag, 0, 0, 0, 0);
                if (tagesdatum < monatsanfang)
                {
                    continue;
                }
                // A day is skipped only when it lies after the retirement date, so the retirement
                // day itself is still processed when the date has no time part.
                if (tagesdatum > mitarbeiterRetirementDate)
                {
                    continue;
                }

                // A cancellation stops the loop; the totals then cover only the days done so far,
                // and the method returns before any saving.
                if (isWorkerCancel)
                {
                    break;
                }

                // Each day's row is computed here and all month totals grow through the ref
                // arguments, so the order of days matters for the values carried from one day to
                // the next.
                var oneTag = MitarbeiterService.ErmittleTagesdaten(mitarbeiter, mitarbeiterfunction, tagesdatum, ref lastTagStempel, ref tageInMonatDiffArbeitszeit,
                     ref totalUe, ref anzahlFeiertage, ref automPausenabzuege, ref tageInMonatSollArbeitszeit, ref monatArbeitszeit, ref monatPausenzeit,
                   ref zuschlagWerte, isZuschlagNeed, ruestzeitTS, MitarbeiterFeiertage, ueberEinst, StichDatum, tageskategorien, isBericht);

                tagesArray.Add(oneTag);
            }

            //Globaler Zeitstempel-Cache wird wieder freigegeben
            GlobalCache.Instance.TempZeitstempelCache = null;
            bool gleichTageImSaldoBeruecksichtigen = GlobalCache.Instance.GlobaleEinstellungen.GleichTageImSaldoBeruecksichtigen;

            //wir aktualisieren die Vormonatssalden + in zuschlagWerte der lastDateWert
            BerechneUeberstundenZuschlag(isZuschlagNeed, monatArbeitszeit, zuschlagWerte, lastDate);

            TimeSpan ausgezahlt = tageskategorien.TotalAusgezahlt;
            TimeSpan gutschrift = tageskategorien.TotalGutschrift;
            // Whether equal days count in the balance changes how taken overtime is totalled.
            TimeSpan abgefeiert = tageskategorien.TotalAbgefeiert(gleichTageImSaldoBeruecksichtigen);
            TimeSpan reduzierung = tageskategorien.TotalReduzierung;
            TimeSpan retMonatAzZuschlageTax = tageskategorien.MonatsAusZuschlagTax;
            TimeSpan retMonatAzZuschlageTaxFree = tageskategorien.MonatsAusZuschlagTaxFree;
            TimeSpan retMonatAzZuschlageTaxAusbezahlt = tageskategorien.MonatsZuschlageZahlungTax;
            TimeSpan retMonatAzZuschlageTaxFreeAusbezahlt = tageskategorien.MonatsZuschlageZahlungTaxFree;

            
            // For an older closed month the stored forfeiture values are combined with the freshly
            // totalled withdrawals; when the stored row has no "Verfall" entry the account balance
            // for the report month is read and used as current balance.
            if (istMonatAbgeschlossen)
            {
                retWerte = new MonatsAllWerte(dictVerfallenDaten, ausgezahlt, gutschrift,
                    abgefeiert, reduzierung, retMonatAzZuschlageTax, retMonatAzZuschlageTaxFree, retMonatAzZuschlageTaxAusbezahlt, retMonatAzZuschlageTaxFreeAusbezahlt);
                if (dictVerfallenDaten.Value("Verfall") == null)
                {
                    double? adsf = UeberstundenService.GetUeberstundenkontoStand((long)mitarbeiter.ID, monat);
                    if (adsf.HasValue)
                    {
                        retWerte.StandardkontoAktuell = adsf.Value;
                    }
                }
            }
            else
            {
                retWerte = new MonatsAllWerte(ausgezahlt, gutschrift, abgefeiert, reduzierung, 
                    retMonatAzZuschlageTax, retMonatAzZuschlageTaxFree, retMonatAzZuschlageTaxAusbezahlt, retMonatAzZuschlageTaxFreeAusbezahlt);
                // For an open month the recalculation flag comes from the overtime service; it can
                // still be forced to true below when no carry-over is found.
                retWerte.NeedRecalculation = UeberstundenService.NeedRecalculation(mitarbeiter.ID, monat);
            }

            retWerte.Tage = tagesArray;
            retWerte.AnzahlFeiertage = anzahlFeiertage;
            retWerte.SollArbeitszeit = tageInMonatSollArbeitszeit;
            // Work time is rounded to whole minutes before it is reported; pause time is rounded
            // the same way and stored as total minutes.
            retWerte.Arbeitszeit = TimeSpanUtil.RoundMinutes(monatArbeitszeit);
            retWerte.Pausenzeit = TimeSpanUtil.RoundMinutes(monatPausenzeit).TotalMinutes;
            retWerte.AutomPausenabzuege = automPausenabzuege;
            retWerte.ZuschlagWerte = zuschlagWerte;
            // The four surcharge conversions are stored in hours as doubles; the report later
            // turns them back into TimeSpans with TimeSpan.FromHours.
            retWerte.UeberstundenAusZuschlageTax = retMonatAzZuschlageTax.TotalHours;
            retWerte.UeberstundenAusZuschlageTaxFree = retMonatAzZuschlageTaxFree.TotalHours;
            retWerte.ZuschlageZahlungTax = retMonatAzZuschlageTaxAusbezahlt.TotalHours;
            retWerte.ZuschlageZahlungTaxFree = retMonatAzZuschlageTaxFreeAusbezahlt.TotalHours;

            //wir holen uns fuer den aktuellen Month den Saldo aus der DB (kann sich nur der Aktuelle aendern)
            DateTime letzterTagMonatUndJahr = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
            var nulll = SingletonBusinessFacade.Instance.GetZuschlagSaldo(mitarbeiter.ID, letzterTagMonatUndJahr);
            if (nulll != null)
            {
                retWerte.ZuschlagWerte.ZuschlageTaxGesamtSaldo = nulll.Value.Key;
                retWerte.ZuschlagWerte.ZuschlageTaxFreeGesamtSaldo = nulll.Value.Value;
            }else
            {
                retWerte.ZuschlagWerte.ZuschlageTaxGesamtSaldo = new TimeSpan();
                retWerte.ZuschlagWerte.ZuschlageTaxFreeGesamtSaldo = new TimeSpan();
            }

            // A missing carry-over is treated as 0 hours; for an open month it also forces a
            // recalculation, which makes the first tracked month save its balance below.
            double? ueberstundenUebertragdouble = GetUeberstundenUebertrag(mitarbeiter, monat);
            if (ueberstundenUebertragdouble.HasValue)
            {
                retWerte.UeberstundenUebertrag = ueberstundenUebertragdouble.Value;
            }
            else
            {
                retWerte.UeberstundenUebertrag = 0;
                if (!istMonatAbgeschlossen)
                {
                    retWerte.NeedRecalculation = true;
                }
            }

            // The employee's overtime settings are copied into the result before the derived
            // figures are computed, since that computation reads them.
            bool minusDifferenzAnrechnen = MitarbeiterService.IsMinusDifferenzAnrechnenFuerMitarbeiters(mitarbeiter.ID);
            retWerte.MinusDiffAnrechnen = minusDifferenzAnrechnen;
            decimal ueberstundenVerfall = MitarbeiterService.GetUeberstundenVerfallDesMitarbeiters(mitarbeiter.ID);
            retWerte.UeberstundenVerfall = Convert.ToDouble(ueberstundenVerfall);
            double? ueberstundenKontoMax = MitarbeiterService.GetUeberstundenKontoMaxDesMitarbeiters(mitarbeiter.ID);
            retWerte.UeberstundenkontoMax = ueberstundenKontoMax;

            bool ueberstundenAuszahlen = MitarbeiterService.GetUeberstundenAuszahlenDesMitarbeiters(mitarbeiter.ID);
            retWerte.UeberstundenAuszahlen = ueberstundenAuszahlen;
            double? ueberstundenMax = MitarbeiterService.GetUeberstundenMaxDesMitarbeiters(mitarbeiter.ID);
            retWerte.UeberstundenMax = ueberstundenMax;

            // Computes forfeiture, cap and current balance from the carry-over and the settings
            // just assigned.
            retWerte.VerfallenDatenBerechnung(istMonatAbgeschlossen);

            // Closed months never recurse and never save. A cancelled run has partial totals and
            // does not save either.
            if (istMonatAbgeschlossen || isWorkerCancel)
            {
                return retWerte;
            }
            
            // Everything below applies to open months only: it decides whether to save this
            // month's balance and whether to walk further back.
            DateTime vormonat = monat.AddMonths(-1);

            //wenn wir an dem Monatsbericht des ersten Monats im ZE-System stehen dann muss die Standarkontoaktuell auch neuberechnet werden
            if (vormonat < DateTimeUtil.GetFirstDayOfMonth(tageZ))
            {
                if (standardkontoAktuellFurTest != null && Math.Abs(retWerte.StandardkontoAktuell - standardkontoAktuellFurTest.Value) > 0.0003)
                {
                    //wir speichern hier
                    UeberstundenService.SetKontostandSchattenArbeitszeit((long)mitarbeiter.ID, monat, TimeSpan.FromHours(retWerte.StandardkontoAktuell));
                    
                    isHatNeueWerte = true;
                }

                if (retWerte.NeedRecalculation)
                {
                    UeberstundenService.SetKontostandSchattenArbeitszeit((long)mitarbeiter.ID, monat, TimeSpan.FromHours(retWerte.StandardkontoAktuell));
                }

                return retWerte;
            }

            //holt sich den Übertrag vom Vormonat ins Ueberstundenkonto Vormonate aktuell

            if (standardkontoAktuellFurTest != null && !retWerte.NeedRecalculation && Math.Abs(retWerte.StandardkontoAktuell - standardkontoAktuellFurTest.Value) < 0.0003)
            {

                return retWerte;
            }

            // Recursion into the previous month without surcharges, passing this month's
            // carry-over as the expected value. It ends at the first tracked month, at a closed
            // month, on a match, on an empty month or on cancellation. Example: April read 10.0 h
            // from March; March recomputes 10.0 h and returns without going further.
            MonatsAllWerte vormonatBerechnet = getMonatsberichtTageEinzeln(mitarbeiter, vormonat, isNurAbschlussdatum, false, ref isWorkerCancel, ref isHatNeueWerte, false, retWerte.UeberstundenUebertrag);
            if (isWorkerCancel)
            {
                return retWerte;
            }

            //wir muessen alway danach aktualiesieren wenn hatten save gemacht, ansonst rattert er ewig
            if (standardkontoAktuellFurTest != null)
            {
                retWerte.UeberstundenUebertrag = vormonatBerechnet.StandardkontoAktuell;
                retWerte.VerfallenDatenBerechnung(false);
                UeberstundenService.SetKontostandSchattenArbeitszeit((long)mitarbeiter.ID, monat, TimeSpan.FromHours(retWerte.StandardkontoAktuell));
                
                isHatNeueWerte = true;
            }
            // The outermost call does not save its own balance; it only refreshes its carry-over
            // and derived figures when some earlier month saved new values.
            if ((standardkontoAktuellFurTest == null) && isHatNeueWerte)
            {
                retWerte.UeberstundenUebertrag = vormonatBerechnet.StandardkontoAktuell;
                retWerte.VerfallenDatenBerechnung(false);
            }
            return retWerte;
        }

        /// <summary>
        /// Adds an overtime surcharge only when surcharges are requested and switched on globally,
        /// and only when the surcharge settings enable overtime for the month that lastDate falls
        /// in.
        /// </summary>
        private static void BerechneUeberstundenZuschlag(bool isZuschlagNeed, TimeSpan monatsarbeitszeit, ZuschlagWerte zuschlagWerte, DateTime lastDate)
        {
            if (isZuschlagNeed && GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv)
            {

                DateTime referenzTagAnfang = new DateTime(lastDate.Year, lastDate.Month, 1);
                var zEinstellung = GlobalCache.Instance.ZuschlagEinstellungen;
                if (zEinstellung.GetOverTime(referenzTagAnfang))
                {
                    //wie wird schaut ob nur minimale Ueberstunden gereicht haben, ansonst wird dieser Zuschlag angezogen
                    double ausreichende = BerechneMonatsArbeitszeit(referenzTagAnfang);
                    //Ueberstunden sind das was ueber die Mindestarbeitszeit geleistet wird.
                    double ueFakedouble = monatsarbeitszeit.TotalHours - ausreichende;
                    if (ueFakedouble > 0)
                    {
                        double zuschlageWert = zEinstellung.GetOverTimeZuschlag(referenzTagAnfang);
                        bool istSteuerfrei = zEinstellung.IsOverTimeTaxFree(referenzTagAnfang);
                        zuschlagWerte.AddMonatValue(ZuschlagComb.Ueberstunden, lastDate, TimeSpan.FromHours(ueFakedouble), zuschlageWert, istSteuerfrei);
                    }
                }
            }
        }

        /// <summary>
        /// Berechnet die Arbeitszeit bei The we a 8H Day
        /// </summary>
        /// <param name="referenzTagAnfang"></param>
        /// <returns></returns>
        public static double BerechneMonatsArbeitszeit(DateTime referenzTagAnfang, double stundenProTag = 8D)
        {
            // Counts Monday to Friday only; holidays are not subtracted. Example: a 30-day month
            // starting on a Monday has 22 weekdays, giving 176 hours at the default of 8 per day.
            int distinctDaysAusreichend = 0;

            int anzahlTage = DateTime.DaysInMonth(referenzTagAnfang.Year, referenzTagAnfang.Month);

            for (int tag = 1; tag <= anzahlTage; tag++)
            {
                DateTime tagesdatum = new DateTime(referenzTagAnfang.Year, referenzTagAnfang.Month, tag);
                if (tagesdatum.DayOfWeek != DayOfWeek.Saturday && tagesdatum.DayOfWeek != DayOfWeek.Sunday)
                {
                    distinctDaysAusreichend++;
                }
            }
            double ausreichendeKappung = distinctDaysAusreichend * stundenProTag;
            return ausreichendeKappung;
        }

        public static KeyValuePair<ulong, TimeSpan> getUeberstundenStand(ulong mitarbeiterId, DateTime monat)
        {
            // Thin pass-through: the database layer returns the account balance as a pair keyed by
            // an unsigned ID.
            return UeberstundenDB.GetUeberstundenkontoStandDesMitarbeitersZumMonat(mitarbeiterId, monat);
        }

        /// <summary>
        /// Holt für einen Mitarbeiter alle Stempel für einen Tag, bei LastDay für ganzen Monat innerhalb von Min. und MaxArbeitzeit
        /// </summary>
        /// <param name="mitarbeiterId"></param>
        /// <param name="anfangDesTages"></param>
        /// <param name="endeDesTages"></param>
        /// <returns></returns>
        public static List<ZeiterfassungZeitstempel> getZeitstempelFuerNurTag(ulong mitarbeiterId, DateTimeOffset anfangDesTages, DateTimeOffset endeDesTages)
        {
            // Queries exactly the given range with no widening, overhang or look-back filtering,
            // unlike the overload below.
            return MonatsberichtDatabase.getZeitstempelFuerMitarbeiterUndTag(mitarbeiterId, anfangDesTages, endeDesTages);
        }

        /// <summary>
        /// Returns the stamps of one day, or of a whole month when isWholeMonth is set, adds stamps
        /// after the range that close a shift started inside it, drops stamps already in
        /// lastTagStempel and sorts the result by time.
        /// </summary>
        public static List<ZeiterfassungZeitstempel> getZeitstempelFuerMitarbeiterUndTag(ulong mitarbeiterId, DateTime tag, List<ZeiterfassungZeitstempel> lastTagStempel,
          bool isWholeMonth = false, bool withAutoPausen = true)
        {
            //wir ermitteln die Stempel erstmal, die wir innerhalb von Start und Ende des Tages schon bekommen
            TimeSpan lokalOffset = DateTimeUtil.GetOffsetLocalTimezone(tag);
            var anfangDesTages = new DateTimeOffset(DateTimeUtil.GetStartOfDay(tag), lokalOffset);
            DateTimeOffset endeDesTages;

            bool istStempelImTagNachMaxArbeit = false;
            DateTimeOffset? tagStempelNachMaxArbeitzeitWennIstStempelImTagNach = null;
            if (isWholeMonth)
            {
                // In month mode the range is widened by one day on each side. Example: called for
                // the 1st, it covers from the start of the last day of the previous month to the
                // end of the 1st of the next month.
                endeDesTages = new DateTimeOffset(DateTimeUtil.GetEndOfDay(new DateTime(tag.Year, tag.Month, DateTime.DaysInMonth(tag.Year, tag.Month))), lokalOffset);
                //Wir starten einen Tag früher, weil wir am 16.01. auch den Stempel des 15.01. benötigen
                anfangDesTages = anfangDesTages.AddDays(-1);
                endeDesTages = endeDesTages.AddDays(1);
            }
            else
            {
                endeDesTages = new DateTimeOffset(DateTimeUtil.GetEndOfDay(tag), lokalOffset);
            }


            List<ZeiterfassungZeitstempel> zeitstempelListe = MonatsberichtDatabase.getZeitstempelFuerMitarbeiterUndTag(mitarbeiterId, anfangDesTages, endeDesTages);
            
            //Wir suchen den ersten Start-Stempel
            bool istHartsto24 = false;
            ZeiterfassungZeitstempel anfangZeitstempel = null;
            foreach (ZeiterfassungZeitstempel zeitstempel in zeitstempelListe)
            {
                if (zeitstempel.IstStart)
                {
                    istHartsto24 = true;
                    anfangZeitstempel = zeitstempel;
                    break;
                }
            }

            //falls vorhanden ermitteln wir die Uberhang-Zeitstempel nach dem Ende des Zeitraums
            if (istHartsto24)
            {
                // Each stamp after the range end is kept when
                // ArbeitstagService.IsGehenInMaxArtbeitZeit, measured from the first start stamp,
                // returns anything other than ArbeitZeitTyp.keine; the time of the last one kept
                // is remembered.
                var zeitstempelUberhang = MonatsberichtDatabase.getUeberhangZeitstempelFuerMitarbeiterUndTag(mitarbeiterId, endeDesTages);
                foreach (ZeiterfassungZeitstempel zeitstempel in zeitstempelUberhang)
                {
                    var action = ArbeitstagService.IsGehenInMaxArtbeitZeit(anfangZeitstempel, zeitstempel, null, (long)mitarbeiterId, withAutoPausen);
                    if (action != ArbeitZeitTyp.keine)
                    {
                        zeitstempelListe.Add(zeitstempel);
                        tagStempelNachMaxArbeitzeitWennIstStempelImTagNach = zeitstempel.TimeStamp;
                    }
                }
            }

            if (istStempelImTagNachMaxArbeit && tagStempelNachMaxArbeitzeitWennIstStempelImTagNach != null)
            {
                List<ZeiterfassungZeitstempel> zeitstempelListeNachMaxArbeitzeit = MonatsberichtDatabase.getZeitstempelFuerMitarbeiterUndTag(mitarbeiterId, endeDesTages,
                    tagStempelNachMaxArbeitzeitWennIstStempelImTagNach.Value.AddSeconds(-1));
                zeitstempelListe.AddRange(zeitstempelListeNachMaxArbeitzeit);
            }

            //wenn wir null bekommen dann nicht, wenn der Tag draufgeblättert wird dann wird der letzte Tag nun doch gesetzt!!! Fehler!!!
            if (lastTagStempel == null)
            {
                // Without previous-day stamps the method calls itself for the day before with an
                // empty list; that nested call therefore does no further look-back, so the
                // recursion is only one level deep.
                lastTagStempel = getZeitstempelFuerMitarbeiterUndTag(mitarbeiterId, tag.AddDays(-1), new List<ZeiterfassungZeitstempel>(), isWholeMonth, withAutoPausen);
            }

            // Stamps whose Id already appears in the previous day's list are removed, so a stamp
            // attributed to the previous day is not returned a second time; an empty list removes
            // nothing.
            zeitstempelListe = zeitstempelListe.FindAll(r => !lastTagStempel.Any(s => s.Id == r.Id));
            // Overhang stamps were appended after the range stamps, so the list is sorted by
            // timestamp before it is returned.
            zeitstempelListe = zeitstempelListe.OrderBy(r => r.TimeStamp).ToList();
            return zeitstempelListe;

        }

        /// <summary>
        /// Erzeugt den Pdf-Bericht für Abteilungen
        /// </summary>
        public static StringHashMap GenerateMonatsberichtAbteilungen(ObservableCollection<AbteilungListItemObject> currentAbteilungEntries, DateTime monat, Mitarbeiter mitarbeiter, bool isSyncService = false, int LCID = 0)
        {
            // A positive LCID from the caller wins; zero or a negative value falls back to the
            // current thread culture.
            int localCulture;
            if (LCID > 0)
            {
                localCulture = LCID;
            }
            else
            {
                localCulture = CultureInfo.CurrentCulture.LCID;
            }

            StringHashMap retMap = new StringHashMap();
            Bericht report;
            DataSet data;
            DataTable tableDaten;
            DataTable tableInfo;

            report = new Bericht();
            // The template path comes from GetBerichtePfad, which may return the fallback location
            // even when no file exists there.
            string reportPath = GetBerichtePfad("StandardAbteilungsbericht.mrt");

            report.Report.Load(reportPath);
            

            // The DataSet name and the table names AbtDaten and AbtMetadaten are what the template
            // binds to.
            data = new DataSet("ZEData");
            tableDaten = new DataTable("AbtDaten");
            tableInfo = new DataTable("AbtMetadaten");

            tableDaten.Columns.Add("IstAbteilung", typeof(bool));
            tableDaten.Columns.Add("IstSummeAbteilung", typeof(bool));
            tableDaten.Columns.Add("IstSummeGesamt", typeof(bool));
            tableDaten.Columns.Add("AbteilungName", typeof(string));
            tableDaten.Columns.Add("AbteilungId", typeof(int));
            tableDaten.Columns.Add("MitarbeiterName", typeof(string));
            tableDaten.Columns.Add("MitarbeiterId", typeof(ulong));
            tableDaten.Columns.Add("IstAbgeschlossen", typeof(bool));
            tableDaten.Columns.Add("AbgeschlossenDatum", typeof(DateTime));
            tableDaten.Columns.Add("Ist", typeof(TimeSpan));
            tableDaten.Columns.Add("Soll", typeof(TimeSpan));
            tableDaten.Columns.Add("Diff", typeof(TimeSpan));
            tableDaten.Columns.Add("IstMonatSaldoMinus", typeof(bool));
            tableDaten.Columns.Add("Ausbezahlt", typeof(TimeSpan));
            tableDaten.Columns.Add("Genommen", typeof(TimeSpan));
            tableDaten.Columns.Add("GutSchtift", typeof(TimeSpan));
            tableDaten.Columns.Add("Reduzierung", typeof(TimeSpan));
            tableDaten.Columns.Add("Zuschlage", typeof(TimeSpan));
            tableDaten.Columns.Add("UberstundenAusZuschlageTaxFree", typeof(TimeSpan));
            tableDaten.Columns.Add("ZuschlageBezahlenTax", typeof(TimeSpan));
            tableDaten.Columns.Add("ZuschlageBezahlenTaxFree", typeof(TimeSpan));
            tableDaten.Columns.Add("UeberstundenVerfallen", typeof(TimeSpan));
            tableDaten.Columns.Add("UeberstundenGekapptUm", typeof(TimeSpan));
            tableDaten.Columns.Add("Verfall_KontoMax", typeof(TimeSpan));
            tableDaten.Columns.Add("MonatUebertrag", typeof(TimeSpan));
            tableDaten.Columns.Add("MonatGesamt", typeof(TimeSpan));
            tableDaten.Columns.Add("UeberstundenkontoStandard", typeof(TimeSpan));
            tableDaten.Columns.Add("Resturlaub",typeof(string));
            tableDaten.Columns.Add("ResturlaubDec", typeof(decimal));

            // The metadata table repeats the figure columns of the total rows and adds
            // industrial-hours mode, employee, month, print date, company and culture.
            tableInfo.Columns.Add("IstAbgeschlossen", typeof(bool));
            tableInfo.Columns.Add("AbgeschlossenDatum", typeof(DateTime));
            tableInfo.Columns.Add("Ist", typeof(TimeSpan));
            tableInfo.Columns.Add("Soll", typeof(TimeSpan));
            tableInfo.Columns.Add("Diff", typeof(TimeSpan));
            tableInfo.Columns.Add("IstMonatSaldoMinus", typeof(bool));
            tableInfo.Columns.Add("InIndustriestunden", typeof(bool));
            tableInfo.Columns.Add("Ausbezahlt", typeof(TimeSpan));
            tableInfo.Columns.Add("Genommen", typeof(TimeSpan));
            tableInfo.Columns.Add("GutSchtift", typeof(TimeSpan));
            tableInfo.Columns.Add("Reduzierung", typeof(TimeSpan));
            tableInfo.Columns.Add("Zuschlage", typeof(TimeSpan));
            tableInfo.Columns.Add("UberstundenAusZuschlageTaxFree", typeof(TimeSpan));
            tableInfo.Columns.Add("ZuschlageBezahlenTax", typeof(TimeSpan));
            tableInfo.Columns.Add("ZuschlageBezahlenTaxFree", typeof(TimeSpan));
            tableInfo.Columns.Add("UeberstundenVerfallen", typeof(TimeSpan));
            tableInfo.Columns.Add("UeberstundenGekapptUm", typeof(TimeSpan));
            tableInfo.Columns.Add("Verfall_KontoMax", typeof(TimeSpan));
            tableInfo.Columns.Add("MonatUebertrag", typeof(TimeSpan));
            tableInfo.Columns.Add("MonatGesamt", typeof(TimeSpan));
            tableInfo.Columns.Add("UeberstundenkontoStandard", typeof(TimeSpan));
            tableInfo.Columns.Add("Resturlaub", typeof(string));
            tableInfo.Columns.Add("ResturlaubDec", typeof(decimal));
            tableInfo.Columns.Add("Mitarbeiter", typeof(string));
            tableInfo.Columns.Add("Monat", typeof(DateTime));
            tableInfo.Columns.Add("Druckdatum", typeof(DateTime));
            tableInfo.Columns.Add("Firma", typeof(string));
            tableInfo.Columns.Add(CULTURE_LCID, typeof(int));

            // Entries flagged as grand total go into the metadata table, one row each; every other
            // entry, employee row or department sum, becomes a detail row.
            foreach (AbteilungListItemObject abteilung in currentAbteilungEntries)
            {
                if (!abteilung.IsGesamtSumme)
                {
                    DataRow rowDaten = tableDaten.NewRow();
                    // A row counts as a department row when its department ID is positive.
                    rowDaten["IstAbteilung"] = abteilung.AbteilungID > 0;
                    rowDaten["IstSummeAbteilung"] = abteilung.IsAbteilungSumme;
                    rowDaten["IstSummeGesamt"] = abteilung.IsGesamtSumme;
                    rowDaten["AbteilungName"] = abteilung.AbteilungName;
                    rowDaten["AbteilungId"] = abteilung.AbteilungID;
                    rowDaten["MitarbeiterName"] = abteilung.MitarbeiterName;
                    rowDaten["MitarbeiterId"] = abteilung.MitarbeiterID;
                    // The closing date is written only when present; otherwise the column stays
                    // DBNull and the flag is false.
                    rowDaten["IstAbgeschlossen"] = abteilung.AbgeschlossenDatum != null;
                    if (abteilung.AbgeschlossenDatum != null)
                    {
                        rowDaten["AbgeschlossenDatum"] = abteilung.AbgeschlossenDatum.Value;
                    }
                    rowDaten["Ist"] = abteilung.MonatIstTS;
                    rowDaten["Soll"] = abteilung.MonatSollTS;
                    rowDaten["Diff"] = abteilung.MonatSaldoTS;
                    rowDaten["IstMonatSaldoMinus"] = abteilung.IsMinusMonatSaldo;
                    TimeSpan ausbezahlt = new TimeSpan(abteilung.AusbezahltTS.Ticks);
                    TimeSpan genommen = new TimeSpan(abteilung.GenommenTS.Ticks);
                    TimeSpan gutschrift = new TimeSpan(abteilung.GutSchriftTS.Ticks);
                    TimeSpan reduzierung = new TimeSpan(abteilung.ReduzierungTS.Ticks);
                    TimeSpan zuschlage = new TimeSpan(abteilung.ZuschlageTS.Ticks);
                    TimeSpan zuschlageFree = new TimeSpan(abteilung.ZuschlageTSTaxFree.Ticks);
                    TimeSpan zuschlageZahlenTax = new TimeSpan(abteilung.ZuschlageBezahlenTaxTS.Ticks);
                    TimeSpan zuschlageZahlenTaxFree = new TimeSpan(abteilung.ZuschlageBezahlenTaxFreeTS.Ticks);
                    rowDaten["Ausbezahlt"] = ausbezahlt;
                    rowDaten["Genommen"] = genommen;
                    rowDaten["GutSchtift"] = gutschrift;
                    rowDaten["Reduzierung"] = reduzierung;
                    // The surcharge column holds taxed plus tax-free time, while the tax-free part
                    // is also given on its own. Example: 3 h taxed and 2 h tax-free give 5 h here
                    // and 2 h in the next column.
                    rowDaten["Zuschlage"] = zuschlage + zuschlageFree;
                    rowDaten["UberstundenAusZuschlageTaxFree"] = zuschlageFree;
                    rowDaten["ZuschlageBezahlenTax"] = zuschlageZahlenTax;
                    rowDaten["ZuschlageBezahlenTaxFree"] = zuschlageZahlenTaxFree;
                    rowDaten["UeberstundenVerfallen"] = abteilung.UeberstundenVerfallenTS;
                    rowDaten["UeberstundenGekapptUm"] = abteilung.UeberstundenGekapptUmTS;
                    rowDaten["Verfall_KontoMax"] = abteilung.Verfall_KontoMaxTS;
                    rowDaten["MonatUebertrag"] = abteilung.MonatUebertragTS;
                    rowDaten["MonatGesamt"] = abteilung.MonatGesamtTS;
                    rowDaten["UeberstundenkontoStandard"] = abteilung.UeberstundenStandardTS;
                    rowDaten["ResturlaubDec"] = abteilung.ResturlaubDec;
                    rowDaten["Resturlaub"] = abteilung.Resturlaub;
                    tableDaten.Rows.Add(rowDaten);
                }
                else
                {
                    DataRow rowInfo = tableInfo.NewRow();
                    rowInfo["IstAbgeschlossen"] = abteilung.AbgeschlossenDatum != null;
                    if (abteilung.AbgeschlossenDatum != null)
                    {
                        rowInfo["AbgeschlossenDatum"] = abteilung.AbgeschlossenDatum.Value;
                    }
                    rowInfo["Ist"] = abteilung.MonatIstTS;
                    rowInfo["Soll"] = abteilung.MonatSollTS;
                    rowInfo["Diff"] = abteilung.MonatSaldoTS;
                    rowInfo["IstMonatSaldoMinus"] = abteilung.IsMinusMonatSaldo;
                    rowInfo["InIndustriestunden"] = abteilung.InIndustriestunden;
                    TimeSpan ausbezahlt = new TimeSpan(abteilung.AusbezahltTS.Ticks);
                    TimeSpan genommen = new TimeSpan(abteilung.GenommenTS.Ticks);
                    TimeSpan gutschrift = new TimeSpan(abteilung.GutSchriftTS.Ticks);
                    TimeSpan reduzierung = new TimeSpan(abteilung.ReduzierungTS.Ticks);
                    TimeSpan zuschlage = new TimeSpan(abteilung.ZuschlageTS.Ticks);
                    TimeSpan zuschlageFree = new TimeSpan(abteilung.ZuschlageTSTaxFree.Ticks);
                    TimeSpan zuschlageZahlenTax = new TimeSpan(abteilung.ZuschlageBezahlenTaxTS.Ticks);
                    TimeSpan zuschlageZahlenTaxFree = new TimeSpan(abteilung.ZuschlageBezahlenTaxFreeTS.Ticks);
                    rowInfo["Ausbezahlt"] = ausbezahlt;
                    rowInfo["Genommen"] = genommen;
                    rowInfo["GutSchtift"] = gutschrift;
                    rowInfo["Reduzierung"] = reduzierung;
                    rowInfo["Zuschlage"] = zuschlage + zuschlageFree;
                    rowInfo["UberstundenAusZuschlageTaxFree"] = zuschlageFree;
                    rowInfo["ZuschlageBezahlenTax"] = zuschlageZahlenTax;
                    rowInfo["ZuschlageBezahlenTaxFree"] = zuschlageZahlenTaxFree;
                    rowInfo["UeberstundenVerfallen"] = abteilung.UeberstundenVerfallenTS;
                    rowInfo["UeberstundenGekapptUm"] = abteilung.UeberstundenGekapptUmTS;
                    rowInfo["Verfall_KontoMax"] = abteilung.Verfall_KontoMaxTS;
                    rowInfo["MonatUebertrag"] = abteilung.MonatUebertragTS;
                    rowInfo["MonatGesamt"] = abteilung.MonatGesamtTS;
                    rowInfo["UeberstundenkontoStandard"] = abteilung.UeberstundenStandardTS;
                    rowInfo["ResturlaubDec"] = abteilung.ResturlaubDec;
                    rowInfo["Resturlaub"] = abteilung.Resturlaub;

                    // Without an employee the name column gets an empty string instead of DBNull.
                    if (mitarbeiter != null)
                    {
                        rowInfo["Mitarbeiter"] = mitarbeiter.FullName;
                    }
                    else
                    {
                        rowInfo["Mitarbeiter"] = "";
                    }
                    rowInfo["Monat"] = monat;
                    rowInfo["Druckdatum"] = DateTime.Now;
                    // The company name is the name of the organisational unit with ID 0.
                    rowInfo["Firma"] = SingletoneUM4.Instance.am.GetOrganisationalUnitByIDLight(0).Name;
                    rowInfo[CULTURE_LCID] = localCulture;
                    tableInfo.Rows.Add(rowInfo);
                }
            }
            data.Tables.Add(tableDaten);
            data.Tables.Add(tableInfo);

            // Data must be registered and the dictionary synchronised before Compile and Render,
            // otherwise the template has no data source under ZEData.
            report.Report.RegData("ZEData", data);
            report.Report.Dictionary.Synchronize();

            // Path.GetTempFileName creates a uniquely named empty file; appending ".pdf" gives a
            // distinct path next to it, and the export writes to that path.
            string retPath = Path.GetTempFileName() + ".pdf";

            report.Report.Compile();
            report.Report.Render();

            StiPdfExportSettings printSettings = new StiPdfExportSettings();
            // The export uses PDF/A-3 compliance, as does the monthly report.
            printSettings.PdfComplianceMode = StiPdfComplianceMode.PdfA3;
            global::Evrolor.Common.FileUtil.IsFileInUse(retPath);
            report.Report.ExportDocument(StiExportFormat.Pdf, retPath, printSettings);

            report.Report.Dictionary.Synchronize();
            StringHashMap extras = new StringHashMap();

            // Callers read the result by these two keys: the written PDF path and the rendered
            // report object.
            retMap.Add("tempPath", retPath);
            retMap.Add("report", report.Report);

            return retMap;
        }

        internal static string GetBerichtePfad(string fileName)
        {
            // The configured report folder is used when set and the file exists in its Berichte
            // subfolder. Otherwise the path falls back to a Berichte folder under the common
            // application data directory, and that fallback is returned whether or not the file
            // exists there.
            string path = EinstellungenService.GetGlobalParameter(UM4GlobaleEinstellung.Berichtspfad.Description());
            if (!String.IsNullOrWhiteSpace(path))
            {
                path = Path.Combine(path, "Berichte", fileName);
                if (!File.Exists(path))
                {
                    path = "";
                }
            }
            else
            {
                path = "";
            }

            if(String.IsNullOrWhiteSpace(path))
            {
                path = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EvroLor Solutions", "Berichte"), fileName);
                var resultIfFileExists = File.Exists(path);
                return path;
            }else
            {
                return path;
            }
        }


        /// <summary>
        /// Builds and exports the monthly report of one employee: decides whether surcharges are
        /// shown, computes the month, writes one detail row per booking plus week rows, fills the
        /// single metadata row with totals, surcharge block, overtime and vacation figures, and
        /// exports through Export2File.
        /// </summary>
        public static StringHashMap getPfadDesPDFMonatsberichts(Mitarbeiter mitarbeiter, DateTime monat, int LCID, bool isZuschlagNeed, bool industrieZeit)
        {
            // Same culture rule as the department report: a positive LCID wins, otherwise the
            // current culture is used.
            int localCulture;
            if (LCID > 0)
            {
                localCulture = LCID;
            }
            else
            {
                localCulture = CultureInfo.CurrentCulture.LCID;
            }
            string reportPath = GetBerichtePfad("StandardMonatsbericht.mrt");
            DataSet data;
            DataTable tableDaten;
            DataTable tableInfo;

            data = new DataSet("ZEData");
            tableDaten = new DataTable("MOBDaten");
            tableInfo = new DataTable("MOBMetadaten");

            // Detail rows carry per-day figures, booking from/to/duration, type texts and
            // comments; week rows carry only the week number.
            tableDaten.Columns.Add("tag", typeof(DateTime));
            tableDaten.Columns.Add("tagessumme", typeof(TimeSpan));
            tableDaten.Columns.Add("tagessoll", typeof(TimeSpan));
            tableDaten.Columns.Add("tagesdiff", typeof(TimeSpan));
            tableDaten.Columns.Add("kumtagesdiff", typeof(double));
            tableDaten.Columns.Add("kumtagessaldo", typeof(TimeSpan));
            tableDaten.Columns.Add("keineArbeitszeitGeplant", typeof(bool));
            tableDaten.Columns.Add("feiertag", typeof(bool));
            tableDaten.Columns.Add("anwesenheit", typeof(bool));
            tableDaten.Columns.Add("abwesenheit", typeof(bool));
            tableDaten.Columns.Add("von", typeof(DateTimeOffset));
            tableDaten.Columns.Add("bis", typeof(DateTimeOffset));
            tableDaten.Columns.Add("dauer", typeof(TimeSpan));
            tableDaten.Columns.Add("zeittyp", typeof(int));
            tableDaten.Columns.Add("zeittypText", typeof(string));
            tableDaten.Columns.Add("kommentar", typeof(string));
            tableDaten.Columns.Add("kommentarKorrektur", typeof(string));
            tableDaten.Columns.Add(MOB_SPALTE_KW, typeof(string));
            tableDaten.Columns.Add("automPausenabzugDauer", typeof(TimeSpan));
            tableDaten.Columns.Add("zeittypTextGesamt", typeof(string));
            tableDaten.Columns.Add("hinweis", typeof(string));
            tableDaten.Columns.Add(MOB_METADATEN_ZUSCHLAGE_OF_TAG, typeof(TimeSpan));

            // The metadata table receives exactly one row, so every total and label of the report
            // lives in that row.
            tableInfo.Columns.Add(MOB_METADATEN_MAID, typeof(string));
            tableInfo.Columns.Add(MOB_METADATEN_NAME, typeof(string));
            tableInfo.Columns.Add(MOB_METADATEN_MONAT, typeof(DateTime));
            tableInfo.Columns.Add(MOB_METADATEN_PERSONALNUMMER, typeof(string));
            tableInfo.Columns.Add(MOB_METADATEN_ABTEILUNG, typeof(string));
            tableInfo.Columns.Add(MOB_METADATEN_ISTAZ, typeof(TimeSpan));
            tableInfo.Columns.Add(MOB_METADATEN_IST_STUNDEN, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_IST_MINUTEN, typeof(int));
            tableInfo.Columns.Add(MOB_METADATEN_IST_SEKUNDEN, typeof(int));
            tableInfo.Columns.Add(MOB_METADATEN_SOLLAZ, typeof(TimeSpan));
            tableInfo.Columns.Add(MOB_METADATEN_SOLL_STUNDEN, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_SOLL_MINUTEN, typeof(int));
            tableInfo.Columns.Add(MOB_METADATEN_SOLL_SEKUNDEN, typeof(int));
            tableInfo.Columns.Add(MOB_METADATEN_DIFFAZ, typeof(TimeSpan));
            tableInfo.Columns.Add(MOB_METADATEN_DIFF_STUNDEN, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_DIFF_MINUTEN, typeof(int));
            tableInfo.Columns.Add(MOB_METADATEN_DIFF_SEKUNDEN, typeof(int));
            tableInfo.Columns.Add(MOB_METADATEN_FEIERTAGE, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_AUTOM_PAUSENABZUEGE, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_MONAT_PAUSE, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_ABW_TAGE, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_UEBERTRAG, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_VERFALL, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_MAX, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_AKT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_ZWISCHEN_SALDOG, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_IST_KAPPUNG, typeof(bool));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_GEKAPPT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_AKT_MONAT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDENKONTO_MAX, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDENKONTO_IST_KAPPUNG, typeof(bool));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDENKONTO_KAPPUNG_REST, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_REST_VORJAHR, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_JAHR, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_SONDER, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_GENEHMIGT_AKT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_GENEHMIGT_REST, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_BEANTRAGT_NOCH_NICHT_GENEHMIGT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_GESAMTANSPRUCH, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_URLAUB_REST, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_IST_ABGESCHLOSSEN, typeof(bool));
            tableInfo.Columns.Add(MOB_METADATEN_ABGESCHLOSSEN_AM, typeof(string));
            tableInfo.Columns.Add("Firma", typeof(string));

            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_AUSZ_ARBEITSZEIT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_GUT_SCHRIFT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_REDUZIERUNG, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_AUS_ZUSCHLAGE_TAX, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_AUS_ZUSCHLAGE_TAX_FREE, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_ABFE_ARBEITSZEIT, typeof(double));
            tableInfo.Columns.Add(MOB_METADATEN_UEBERSTUNDEN_ENTN_ARBEITSZEIT, typeof(double));

            tableInfo.Columns.Add(ZUSCHLAGE_LBL, typeof(string));
            tableInfo.Columns.Add("ZuschlageLbl1", typeof(string));
            tableInfo.Columns.Add("ZuschlageLbl2", typeof(string));
            tableInfo.Columns.Add("ZuschlageLbl3", typeof(string));
            tableInfo.Columns.Add(IST_INDUSTRIE_ZEIT, typeof(bool));
            tableInfo.Columns.Add(CULTURE_LCID, typeof(int));


            // The surcharge block is laid out in 18 fixed slots; each slot has a name plus three
            // value columns: overall hours, taxed part and tax-free part.
            tableInfo.Columns.Add("ZuschlagName_1", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_2", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_3", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_4", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_5", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_6", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_7", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_8", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_9", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_10", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_11", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_12", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_13", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_14", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_15", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_16", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_17", typeof(string));
            tableInfo.Columns.Add("ZuschlagName_18", typeof(string));

            tableInfo.Columns.Add("ZuschlagWerte_1", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_2", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_3", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_4", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_5", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_6", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_7", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_8", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_9", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_10", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_11", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_12", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_13", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_14", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_15", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_16", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_17", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte_18", typeof(string));

            tableInfo.Columns.Add("ZuschlagWerte2_1", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_2", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_3", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_4", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_5", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_6", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_7", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_8", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_9", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_10", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_11", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_12", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_13", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_14", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_15", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_16", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_17", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte2_18", typeof(string));

            tableInfo.Columns.Add("ZuschlagWerte3_1", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_2", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_3", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_4", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_5", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_6", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_7", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_8", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_9", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_10", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_11", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_12", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_13", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_14", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_15", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_16", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_17", typeof(string));
            tableInfo.Columns.Add("ZuschlagWerte3_18", typeof(string));

            DataRow rowInfo = tableInfo.NewRow();

            bool isWorkerCancel = false;
            bool isBericht = true;

            // With surcharges switched off globally, none are shown. Otherwise a per-employee
            // setting, when present, overrides the caller's flag; when it is absent the caller's
            // value stays.
            if (!GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv)
            {
                isZuschlagNeed = false;
            }
            else
            {
                MitarbeiterEinstellungen ueberEinst = MitarbeiterService.GetMitarbeiterEinstellungen(mitarbeiter.ID);
                if (ueberEinst.ZuschlagAktivMA != null)
                {
                    isZuschlagNeed = ueberEinst.ZuschlagAktivMA.Value;
                }
            }

            bool isNurAbschlussdatum = false;
            bool isHatNeuWerte = false;
            // isBericht is true here, so the day calculation runs in report mode; the cancel flag
            // is local, so this run cannot be cancelled from outside.
            MonatsAllWerte monatsbericht = getMonatsberichtTageEinzeln(mitarbeiter, monat, isNurAbschlussdatum, isZuschlagNeed, 
                ref isWorkerCancel, ref isHatNeuWerte, isBericht);

            EvroLor.UserManagement.User mitarb = new EvroLor.UserManagement.User();
            mitarb.ID = mitarbeiter.ID;
            OrganisationalUnit o = new OrganisationalUnit();
            o.ID = mitarbeiter.OrgUnit.ID;
            o.Name = mitarbeiter.OrgUnit.Name;
            mitarb.OrgUnit = o;

            // The running balance starts at the carry-over and grows by each day's KumTagesDiff in
            // hours. Example: carry-over 5.0 h and day values +0.5 and -1.0 give 5.5 and then 4.5
            // on the rows of those days.
            double telespanRestUebertrag = monatsbericht.UeberstundenUebertrag;
            foreach (AuswertungMonatsberichtTagDto tagDto in monatsbericht.Tage)
            {
                // A week row is inserted before a day that is the first day of the week in the
                // current culture; for other days kw is -1 and no week row is added.
                Int32 kw = DateTimeUtil.GetFirstDayOfWeek(tagDto.tagesdatum,CultureInfo.CurrentCulture) == tagDto.tagesdatum ? tagDto.KW : - 1;
                Boolean isWeekEnd = DateTimeUtil.GetLastDayOfWeek(tagDto.tagesdatum, CultureInfo.CurrentCulture) == tagDto.tagesdatum;
                telespanRestUebertrag += tagDto.KumTagesDiff.TotalHours;

                if (kw > -1)
                {
                    // dem Bericht die Wochenzeileninfo mitgeben für anzeigesteuerung in der Berichtvorlage
                    DataRow rowWoche = NeueWochenzeile(tableDaten);
                    rowWoche[MOB_SPALTE_KW] = kw;
                    tableDaten.Rows.Add(rowWoche);
                }

                string zeittypTextGesamt = "";

                    // The cumulative type text of the day depends on industrial-hours mode and is
                    // merged into the first booking row or used alone on a day without bookings.
                    zeittypTextGesamt = tagDto.DetailsKummuliert(industrieZeit);


                // A day with several bookings gets one row per booking; all rows of a day repeat
                // the day figures from NeueZeile and the same running balance.
                if (tagDto.zeitbuchungen.Count > 0)
                {
                    // die Zeitbuchung ist der Detailinhalt des Tages (tagDto), also Von bis usw.
                    // falls ein Tag mehrere Zeitbuchungen hat, wird im Array hinter dem Tag (oder der Woche) die nachfolgende Zeitbuchung angehaengt.
                    Int32 i = -1;
                    foreach (Zeitbuchung zb in tagDto.zeitbuchungen)
                    {
                        i++;
                        DataRow rowDaten = NeueZeile(tableDaten, tagDto);


                        // Die Info ist pro Tag 2x enthalten - 1x bei der ersten Zeit und für die Kumulierten Saldo in der ersten (ggfs.einzigen) Zeitzeile.
                        if (i == 0)
                        {
                            // Only the first row of a day carries the day-related hint, the
                            // automatic pause deduction and the day's surcharge sum; later rows
                            // get a hint for the booking alone.
                            rowDaten["hinweis"] = UeberstundenService.GetHinweis(tagDto, zb);
                            rowDaten["kumtagessaldo"] = TimeSpanUtil.FromDoubleHours(telespanRestUebertrag);
                            rowDaten["kumtagesdiff"] = telespanRestUebertrag;
                            rowDaten[MOB_SPALTE_KW] = -1; //die KW-Info nur für Wochenzeilen haben
                            if (tagDto.DauerAutomatischerPausenabzug != null)
                            {
                                rowDaten["automPausenabzugDauer"] = tagDto.DauerAutomatischerPausenabzug;
                            }
                            else
                            {
                                rowDaten["automPausenabzugDauer"] = new TimeSpan();
                            }
                            rowDaten[MOB_METADATEN_ZUSCHLAGE_OF_TAG] = monatsbericht.ZuschlagWerte.GetSumValueOfTagOfProzent(tagDto.tagesdatum);
                        }
                        else
                        {
                            rowDaten["hinweis"] = UeberstundenService.GetHinweis(null, zb);
                            rowDaten["kumtagessaldo"] = TimeSpanUtil.FromDoubleHours(telespanRestUebertrag);
                            rowDaten["kumtagesdiff"] = telespanRestUebertrag;
                            rowDaten[MOB_SPALTE_KW] = -1; //die KW-Info nur für Wochenzeilen haben
                        }

                        rowDaten["von"] = zb.von;
                        rowDaten["bis"] = zb.bis;
                        rowDaten["dauer"] = zb.dauer;
                        rowDaten["zeittyp"] = zb.zeittyp.Id;
                        rowDaten["zeittypText"] = zb.zeittyp.Bezeichnung;
                        // A pause that runs into the next day is marked with a suffix and replaces
                        // the cumulative text; otherwise the cumulative text is appended below the
                        // type name on the first row only.
                        if (zb.IsPauseInNextDay(tagDto.tagesdatum))
                        {
                            rowDaten["zeittypTextGesamt"] = zb.zeittyp.Bezeichnung + " (Nächster Tag)";
                        }
                        else if (string.IsNullOrWhiteSpace(zeittypTextGesamt))
                        {
                            rowDaten["zeittypTextGesamt"] = zb.zeittyp.Bezeichnung;
                        }
                        else
                        {
                            if (i == 0) // erste Zeile des aktuellen Tages
                            {
                                rowDaten["zeittypTextGesamt"] = zb.zeittyp.Bezeichnung + Environment.NewLine + zeittypTextGesamt;
                            }
                            else
                            {
                                rowDaten["zeittypTextGesamt"] = zb.zeittyp.Bezeichnung;
                            }
                        }
                        rowDaten["kommentar"] = zb.kommentar;
                        rowDaten["kommentarKorrektur"] = zb.kommentarKorrekturbuchung;
                        tableDaten.Rows.Add(rowDaten);
                    }
                }
                else
                {
                    // Tagessatz einfuegen, der keine Zeitbuchung hat
                    DataRow rowDaten = NeueZeile(tableDaten, tagDto);
                    rowDaten["hinweis"] = UeberstundenService.GetHinweis(tagDto, null);
                    if (string.IsNullOrWhiteSpace(zeittypTextGesamt))
                    {
                        rowDaten["zeittypTextGesamt"] = "";
                    }
                    else
                    {
                        rowDaten["zeittypTextGesamt"] = zeittypTextGesamt;
                    }
                    rowDaten["kumtagessaldo"] = TimeSpanUtil.FromDoubleHours(telespanRestUebertrag);
                    rowDaten["kumtagesdiff"] = telespanRestUebertrag;
                    rowDaten[MOB_SPALTE_KW] = -1; //die KW-Info nur für Wochenzeilen haben
                    rowDaten[MOB_METADATEN_ZUSCHLAGE_OF_TAG] = monatsbericht.ZuschlagWerte.GetSumValueOfTagOfProzent(tagDto.tagesdatum);
                    tableDaten.Rows.Add(rowDaten);
                }
            }

            data.Tables.Add(tableDaten);
            // The surcharge block is filled when surcharges are requested or the stored month says
            // surcharges were active.
            if (isZuschlagNeed|| monatsbericht.IsZuschlagAktiv == true)
            {
                int id = 1;
                string cds, cha, chff;
                // Month values are ordered by Position and only non-zero ones take a slot, so slot
                // numbers shift with the data; the slot counter id starts at 1.
                foreach (var item in monatsbericht.ZuschlagWerte.GetValuesOfMonat().OrderBy(z=>z.Position).ToList())
                {
                    #region data

                    if (item.Value != TimeSpan.Zero)
                    {
                        switch (item.Comb)
                        {
                            
                            case ZuschlagComb.Nacht:
                                cds = "Nacht:";
                                break;
                            case ZuschlagComb.Samstag:
                                cds = "Samstag:";
                                break;
                            case ZuschlagComb.SonNacht:
                                cds = "Sa.+Nacht:";
                                break;
                            case ZuschlagComb.SonFeiertag:
                                cds = "Sa.+Feiertag:";
                                break;
                            case ZuschlagComb.SonNachtFeiertag:
                                cds = "Sa.+Nacht+Feiertag:";
                                break;
                            case ZuschlagComb.Sonntag:
                                cds = "Sonntag:";
                                break;
                            case ZuschlagComb.SonntagNacht:
                                cds = "So.+Nacht:";
                                break;
                            case ZuschlagComb.SonntagFeiertag:
                                cds = "So.+Feiertag:";
                                break;
                            case ZuschlagComb.SonntagNachtFeiertag:
                                cds = "So.+Nacht+Feiertag:";
                                break;
                            case ZuschlagComb.Feiertag:
                                cds = "Feiertag:";
                                break;
                            case ZuschlagComb.FeiertagNacht:
                                cds = "Feiertag+Nacht:";
                                break;
                            case ZuschlagComb.Ueberstunden:
                                cds = "Überstunden:";
                                break;
                            // Combinations without a label here get an empty name but still take a
                            // slot.
                            default:
                                cds = "";
                                break;
                        }


                        rowInfo[String.Format("ZuschlagName_{0}", id)] = "    " + cds;
                        var rtest1 = TimeSpanUtil.getTimeSpanStundenFormatted(item.Value, localCulture, industrieZeit);
                        var ch = monatsbericht.ZuschlagWerte.GetZuschlagCombOfMonatOfProzent(item.Comb, monat, false);
                        var chf = monatsbericht.ZuschlagWerte.GetZuschlagCombOfMonatOfProzent(item.Comb, monat, true);

                        // Zero taxed or tax-free parts are shown as empty text instead of a
                        // formatted zero.
                        if (ch != new TimeSpan())
                        {
                            cha = TimeSpanUtil.getTimeSpanStundenFormatted(ch, localCulture, industrieZeit);
                        }
                        else
                        {
                            cha = "";
                        }

                        if (chf != new TimeSpan())
                        {
                            chff = TimeSpanUtil.getTimeSpanStundenFormatted(chf, localCulture, industrieZeit);
                        }
                        else
                        {
                            chff = "";
                        }

                        rowInfo[String.Format("ZuschlagWerte_{0}", id)] = rtest1;
                        rowInfo[String.Format("ZuschlagWerte2_{0}", id)] = cha;
                        rowInfo[String.Format("ZuschlagWerte3_{0}", id)] = chff;

                        id++;
                    }
                    #endregion

                }

                // The subtotal row leaves the overall column empty and shows only the taxed and
                // tax-free month sums.
                rowInfo[String.Format("ZuschlagName_{0}", id)] = "Zwischensaldo:";
                cds = "";
                cha = TimeSpanUtil.getTimeSpanStundenFormatted(monatsbericht.ZuschlagWerte.GetSumOfMonatOfProzent(monat, false), localCulture, industrieZeit);
                chff = TimeSpanUtil.getTimeSpanStundenFormatted(monatsbericht.ZuschlagWerte.GetSumOfMonatOfProzent(monat, true), localCulture, industrieZeit);
                rowInfo[String.Format("ZuschlagWerte_{0}", id)] = cds;
                rowInfo[String.Format("ZuschlagWerte2_{0}", id)] = cha;
                rowInfo[String.Format("ZuschlagWerte3_{0}", id)] = chff;
                id++;

                // The month balance per tax class is the month sum minus what was paid out and
                // minus what was turned into overtime. Example: taxed sum 10 h, paid 3 h,
                // converted 2 h give 5 h.
                var zsu = monatsbericht.ZuschlagWerte.GetSumOfMonatOfProzent(monat, false) - TimeSpan.FromHours(monatsbericht.ZuschlageZahlungTax + monatsbericht.UeberstundenAusZuschlageTax);
                var zsuf = monatsbericht.ZuschlagWerte.GetSumOfMonatOfProzent(monat, true) - TimeSpan.FromHours(monatsbericht.ZuschlageZahlungTaxFree + monatsbericht.UeberstundenAusZuschlageTaxFree);

                rowInfo[String.Format("ZuschlagName_{0}", id)] = "    Ausgezahlt:";
                cds = "";
                if (monatsbericht.ZuschlageZahlungTax != 0)
                {
                    cha = TimeSpanUtil.getTimeSpanStundenFormatted(TimeSpan.FromHours(monatsbericht.ZuschlageZahlungTax), localCulture, industrieZeit);
                }else
                {
                    cha = "";
                }
                if (monatsbericht.ZuschlageZahlungTaxFree != 0)
                {
                    chff = TimeSpanUtil.getTimeSpanStundenFormatted(TimeSpan.FromHours(monatsbericht.ZuschlageZahlungTaxFree), localCulture, industrieZeit);
                }
                else
                {
                    chff = "";
                }
                rowInfo[String.Format("ZuschlagWerte_{0}", id)] = cds;
                rowInfo[String.Format("ZuschlagWerte2_{0}", id)] = cha;
                rowInfo[String.Format("ZuschlagWerte3_{0}", id)] = chff;

                id++;

                rowInfo[String.Format("ZuschlagName_{0}", id)] = "    Zu Überstunden:";
                cds = "";
                if (monatsbericht.UeberstundenAusZuschlageTax != 0)
                {
                    cha = TimeSpanUtil.getTimeSpanStundenFormatted(TimeSpan.FromHours(monatsbericht.UeberstundenAusZuschlageTax), localCulture, industrieZeit);
                }
                else
                {
                    cha = "";
                }
                if (monatsbericht.UeberstundenAusZuschlageTaxFree != 0)
                {
                    chff = TimeSpanUtil.getTimeSpanStundenFormatted(TimeSpan.FromHours(monatsbericht.UeberstundenAusZuschlageTaxFree), localCulture, industrieZeit);
                }
                else
                {
                    chff = "";
                }
                rowInfo[String.Format("ZuschlagWerte_{0}", id)] = cds;
                rowInfo[String.Format("ZuschlagWerte2_{0}", id)] = cha;
                rowInfo[String.Format("ZuschlagWerte3_{0}", id)] = chff;
                id++;

                rowInfo[String.Format("ZuschlagName_{0}", id)] = "Monatssaldo:";

                cds = "";
                cha = TimeSpanUtil.getTimeSpanStundenFormatted(zsu, localCulture, industrieZeit);
                chff = TimeSpanUtil.getTimeSpanStundenFormatted(zsuf, localCulture, industrieZeit);
                rowInfo[String.Format("ZuschlagWerte_{0}", id)] = cds;
                rowInfo[String.Format("ZuschlagWerte2_{0}", id)] = cha;
                rowInfo[String.Format("ZuschlagWerte3_{0}", id)] = chff;
                id++;

                // With the global setting on, two more slots show the previous months' surcharge
                // balance and the total of month balance plus that carry-over.
                if (GlobalCache.Instance.GlobaleEinstellungen.ZuschlagMitVormonatssaldo)
                {
                    rowInfo[String.Format("ZuschlagName_{0}", id)] = "Übertrag Vormonate:";
                    cds = "";
                    cha = TimeSpanUtil.getTimeSpanStundenFormatted(monatsbericht.ZuschlagWerte.VorMonatTax, localCulture, industrieZeit);
                    chff = TimeSpanUtil.getTimeSpanStundenFormatted(monatsbericht.ZuschlagWerte.VorMonatTaxFree, localCulture, industrieZeit);

                    rowInfo[String.Format("ZuschlagWerte_{0}", id)] = cds;
                    rowInfo[String.Format("ZuschlagWerte2_{0}", id)] = cha;
                    rowInfo[String.Format("ZuschlagWerte3_{0}", id)] = chff;
                    id++;

                    rowInfo[String.Format("ZuschlagName_{0}", id)] = "Gesamtsaldo:";
                    cds = "";
                    cha = TimeSpanUtil.getTimeSpanStundenFormatted(zsu + monatsbericht.ZuschlagWerte.VorMonatTax, localCulture, industrieZeit);
                    chff = TimeSpanUtil.getTimeSpanStundenFormatted(zsuf + monatsbericht.ZuschlagWerte.VorMonatTaxFree, localCulture, industrieZeit);
                    rowInfo[String.Format("ZuschlagWerte_{0}", id)] = cds;
                    rowInfo[String.Format("ZuschlagWerte2_{0}", id)] = cha;
                    rowInfo[String.Format("ZuschlagWerte3_{0}", id)] = chff;
                    id++;
                }


                //Bugfix, wir reservieren 18 Platze fuer Zuschlagswerten, falls es nicht 
                for (int i = id; i <= 18; i++)
                {
                    rowInfo[String.Format("ZuschlagName_{0}", i)] = "";
                    rowInfo[String.Format("ZuschlagWerte_{0}", i)] = "";
                }

            }

            // The closing date is written only for closed months; open months get null in that
            // column.
            if (monatsbericht.IstAbgeschlossen)
            {
                rowInfo[MOB_METADATEN_IST_ABGESCHLOSSEN] = monatsbericht.IstAbgeschlossen;
                rowInfo[MOB_METADATEN_ABGESCHLOSSEN_AM] = monatsbericht.AbgeschlossenAm;
            }
            else
            {
                rowInfo[MOB_METADATEN_ABGESCHLOSSEN_AM] = null;
            }

            rowInfo["Firma"] = SingletoneUM4.Instance.am.GetOrganisationalUnitByIDLight(0).Name;
            rowInfo[MOB_METADATEN_MAID] = mitarbeiter.ID;
            rowInfo[MOB_METADATEN_NAME] = mitarbeiter.FullName;
            rowInfo[MOB_METADATEN_MONAT] = monat;
            rowInfo[MOB_METADATEN_PERSONALNUMMER] = mitarbeiter.PersonnelNumber;
            rowInfo[MOB_METADATEN_ABTEILUNG] = mitarbeiter.OrgUnitName;
            rowInfo[MOB_METADATEN_ISTAZ] = monatsbericht.Arbeitszeit;
            rowInfo[MOB_METADATEN_IST_STUNDEN] = monatsbericht.IstStunden;
            rowInfo[MOB_METADATEN_IST_MINUTEN] = monatsbericht.IstMinuten;
            rowInfo[MOB_METADATEN_IST_SEKUNDEN] = monatsbericht.IstSekunden;
            rowInfo[MOB_METADATEN_SOLLAZ] = monatsbericht.SollArbeitszeit;
            rowInfo[MOB_METADATEN_SOLL_STUNDEN] = monatsbericht.SollStunden;
            rowInfo[MOB_METADATEN_SOLL_MINUTEN] = monatsbericht.SollMinuten;
            rowInfo[MOB_METADATEN_SOLL_SEKUNDEN] = monatsbericht.SollSekunden;
            rowInfo[MOB_METADATEN_DIFFAZ] = monatsbericht.DiffArbeitszeit;
            rowInfo[MOB_METADATEN_DIFF_STUNDEN] = monatsbericht.DiffStunden;
            rowInfo[MOB_METADATEN_DIFF_MINUTEN] = monatsbericht.DiffMinuten;
            rowInfo[MOB_METADATEN_DIFF_SEKUNDEN] = monatsbericht.DiffSekunden;

            // Surcharge labels follow the same condition as the surcharge block, so the headings
            // appear only together with the values.
            if (isZuschlagNeed || (monatsbericht.IsZuschlagAktiv == true))
            {
                rowInfo[ZUSCHLAGE_LBL] = "Zuschlag (Std.)";
                rowInfo["ZuschlageLbl1"] = "Arbeitszeit";
                rowInfo["ZuschlageLbl2"] = "Mit Steuer";
                rowInfo["ZuschlageLbl3"] = "Ohne Steuer";
            }
            else
            {
                rowInfo[ZUSCHLAGE_LBL] = "";
                rowInfo["ZuschlageLbl1"] = "";
                rowInfo["ZuschlageLbl2"] = "";
                rowInfo["ZuschlageLbl3"] = "";
            }

            rowInfo[IST_INDUSTRIE_ZEIT] = industrieZeit;
            rowInfo[CULTURE_LCID] = localCulture;
            rowInfo[MOB_METADATEN_FEIERTAGE] = monatsbericht.AnzahlFeiertage;
            rowInfo[MOB_METADATEN_MONAT_PAUSE] = monatsbericht.Pausenzeit;
            rowInfo[MOB_METADATEN_ABW_TAGE] = monatsbericht.AnzahlAbwesenheitTage;
            rowInfo[MOB_METADATEN_AUTOM_PAUSENABZUEGE] = monatsbericht.AutomPausenabzuege;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_VERFALL] = monatsbericht.UeberstundenVerfall;
            // A missing monthly cap or account maximum is written as DBNull so the template can
            // tell "not configured" from zero.
            if (monatsbericht.UeberstundenMax != null)
            {
                rowInfo[MOB_METADATEN_UEBERSTUNDEN_MAX] = monatsbericht.UeberstundenMax.Value;
            }
            else
            {
                rowInfo[MOB_METADATEN_UEBERSTUNDEN_MAX] = DBNull.Value;
            }
            if (monatsbericht.UeberstundenkontoMax != null)
            {
                rowInfo[MOB_METADATEN_UEBERSTUNDENKONTO_MAX] = monatsbericht.UeberstundenkontoMax.Value;
            }
            else
            {
                rowInfo[MOB_METADATEN_UEBERSTUNDENKONTO_MAX] = DBNull.Value;
            }
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_UEBERTRAG] = monatsbericht.UeberstundenUebertrag;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_AKT_MONAT] = monatsbericht.NachEntnahme;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_GUT_SCHRIFT] = monatsbericht.UberstundenGutSchrift;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_AUSZ_ARBEITSZEIT] = monatsbericht.UeberstundenAusbezahlt;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_ABFE_ARBEITSZEIT] = monatsbericht.UeberstundenGenommen;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_ENTN_ARBEITSZEIT] = monatsbericht.UeEntnommenArbeitszeit;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_REDUZIERUNG] = monatsbericht.UeberstundenReduzierung;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_AUS_ZUSCHLAGE_TAX] = monatsbericht.UeberstundenAusZuschlageTax;
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_AUS_ZUSCHLAGE_TAX_FREE] = monatsbericht.UeberstundenAusZuschlageTaxFree;

            // Intermediate balance in hours: monthly difference plus withdrawn hours minus the
            // forfeiture threshold. Example: difference 12 h, withdrawn 2 h, threshold 5 h give 9
            // h.
            rowInfo[MOB_METADATEN_ZWISCHEN_SALDOG] = monatsbericht.DiffArbeitszeit.TotalHours + monatsbericht.UeEntnommenArbeitszeit - monatsbericht.UeberstundenVerfall;

            rowInfo[MOB_METADATEN_UEBERSTUNDEN_IST_KAPPUNG] = monatsbericht.IstGekappt;
            // The capped amount is written only when capping happened; otherwise the column stays
            // DBNull.
            if (monatsbericht.IstGekappt == true)
            {
                rowInfo[MOB_METADATEN_UEBERSTUNDEN_GEKAPPT] = monatsbericht.Gekappt;
            }
            rowInfo[MOB_METADATEN_UEBERSTUNDEN_AKT] = monatsbericht.StandardkontoAktuell;

            rowInfo[MOB_METADATEN_UEBERSTUNDENKONTO_IST_KAPPUNG] = monatsbericht.IstVerfall_KontoMax;
            rowInfo[MOB_METADATEN_UEBERSTUNDENKONTO_KAPPUNG_REST] = monatsbericht.Verfall_KontoMax;


            // Vacation statistics are requested for the report year up to monat plus one month
            // minus one day, which for a monat on the 1st is the last day of the month. If none
            // exist, the vacation year is created for the user and the request is repeated once.
            if (monatsbericht.vyInfo == null)
            {
                monatsbericht.vyInfo = SingletoneUM4.Instance.am.GetVacationYearStatisticsForUserWithID(mitarbeiter.ID,monat.Year, monat.AddMonths(1).AddDays(-1));
                if (monatsbericht.vyInfo == null)
                {
                    var userlocal = SingletoneUM4.Instance.am.GetUser(mitarbeiter.ID, true, true, true, false, false, 1);
                    bool created = false;
                    SingletoneUM4.Instance.am.EnsureVacationYearForUser(userlocal, monat.Year, ref created);

                    monatsbericht.vyInfo = SingletoneUM4.Instance.am.GetVacationYearStatisticsForUserWithID(mitarbeiter.ID,monat.Year, monat.AddMonths(1).AddDays(-1));
                }
            }

            // When statistics are still missing after the retry, all vacation columns stay DBNull.
            if (monatsbericht.vyInfo != null)
            {
                decimal urlaubVorjahr = monatsbericht.vyInfo.CarriedLeave;
                rowInfo[MOB_METADATEN_URLAUB_REST_VORJAHR] = urlaubVorjahr;

                decimal urlaub = monatsbericht.vyInfo.AnnualLeave;
                rowInfo[MOB_METADATEN_URLAUB_JAHR] = urlaub;

                decimal urlaubSonder = monatsbericht.vyInfo.SpecialLeave;
                rowInfo[MOB_METADATEN_URLAUB_SONDER] = urlaubSonder;

                decimal urlaubGenehmigtAkt = monatsbericht.vyInfo.LeaveSubstractionsApprovedUptoDueDate;
                rowInfo[MOB_METADATEN_URLAUB_GENEHMIGT_AKT] = urlaubGenehmigtAkt;
                decimal urlaubGenehmigtRest = monatsbericht.vyInfo.LeaveSubstractionsApprovedAfterDueDate;
                rowInfo[MOB_METADATEN_URLAUB_GENEHMIGT_REST] = urlaubGenehmigtRest;
                decimal urlaubBeantragt = monatsbericht.vyInfo.LeaveSubtractionsRequested;
                rowInfo[MOB_METADATEN_URLAUB_BEANTRAGT_NOCH_NICHT_GENEHMIGT] = urlaubBeantragt;
                decimal urlaubGesamtanspruch = monatsbericht.vyInfo.LeaveEntitlement;
                rowInfo[MOB_METADATEN_URLAUB_GESAMTANSPRUCH] = urlaubGesamtanspruch;
                decimal urlaubRest = monatsbericht.vyInfo.LeaveRemaining;
                rowInfo[MOB_METADATEN_URLAUB_REST] = urlaubRest;
            }

            tableInfo.Rows.Add(rowInfo);

            data.Tables.Add(tableInfo);

            return Export2File(data, reportPath);
        }

        /// <summary>
        /// Loads the template, removes the data sources stored in it so only the ZEData set
        /// registered here is used, then compiles, renders and exports as PDF/A-3.
        /// </summary>
        private static StringHashMap Export2File(DataSet data, string reportPath)
        {
            Bericht report;
            string retPath;

            report = new Bericht();
            report.Report.Load(reportPath);

            report.Report.Dictionary.Databases.Clear();
            report.Report.RegData("ZEData", data);
            report.Report.Dictionary.Synchronize();

            // The path actually written and returned is whatever FileUtil.GetUnusedPath gives for
            // this fixed temporary file name.
            retPath = Path.Combine(Path.GetTempPath(), "TmpMonatsbericht.pdf");

            report.Report.Compile();
            report.Report.Render();

            StiPdfExportSettings printSettings = new StiPdfExportSettings();

            printSettings.PdfComplianceMode = StiPdfComplianceMode.PdfA3;

            retPath = global::Evrolor.Common.FileUtil.GetUnusedPath(retPath);

            report.Report.ExportDocument(StiExportFormat.Pdf, retPath, printSettings);

            report.Report.Dictionary.Synchronize();
            StringHashMap retMap = new StringHashMap();

            retMap.Add("tempPath", retPath);
            retMap.Add("report", report.Report);

            return retMap;
        }


        #region Hilfsklassen
        /// <summary>
        /// Splits a month's hour difference into forfeited, capped, withdrawn and kept hours and
        /// updates the account balance. The first ueVerfall hours of a positive difference lapse,
        /// the rest is capped at ueMax, withdrawn hours are subtracted, and the result is added to
        /// the previous balance, which is limited by ueKontoMax. Fields not assigned in a branch
        /// keep their previous values.
        /// </summary>
        private static void VerfallenDatenBerechnung(double diffAzSoll, double ueVerfall, double? ueMax, bool minusDifferenzAnrechnen, double? ueKontoMax,
            ref UeberstundenMonatswerte Result)
        {
            // The monthly cap setting is copied into the result only when one is configured.
            if (ueMax != null)
            {
                Result.EinstellungMonatKappung = ueMax.Value;
            }

            //wir prüfen, ob wir überhaupt Überstunden des aktuellen Monats haben > 0 und diese auch Verfallen werden (also das Uebertrag-plus-Aktuell groesser Verfall ist)
            if (diffAzSoll > 0 && diffAzSoll > ueVerfall)
            {
                // Example: difference 20 h, threshold 5 h, cap 10 h, withdrawn 3 h: 5 h lapse, 15
                // h remain, 5 h are capped, 10 h remain after capping and 7 h after withdrawal.
                Result.IstVerfallen = true;
                double nachVerfall = diffAzSoll - ueVerfall;
                Result.NachVerfall = nachVerfall; //Ueberstunden im aktuellen (Verfall), aber vorgefuehrten Monat
                Result.Verfallen = ueVerfall;
                double nachKappung = nachVerfall;
                if ((ueMax != null) && (nachKappung > ueMax.Value))
                {
                    Result.IstGekappt = true;
                    double gekapped = nachKappung - ueMax.Value;
                    Result.Gekappt = gekapped;
                    nachKappung = ueMax.Value;
                    Result.NachKappung = ueMax.Value;
                }
                else
                {
                    Result.IstGekappt = false;
                    Result.NachKappung = nachKappung;
                }
                double nachEntnahme = nachKappung;
                nachEntnahme = nachEntnahme - Result.UeEntnommenArbeitszeit;
                Result.NachEntnahme = nachEntnahme;
            }
            else if (diffAzSoll > 0 && diffAzSoll <= ueVerfall)
            {
                // A positive difference not above the threshold lapses completely. Example:
                // difference 4 h, threshold 5 h: 4 h lapse and the result is 0 minus the withdrawn
                // hours.
                Result.IstVerfallen = true;
                Result.NachVerfall = 0;
                Result.Verfallen = diffAzSoll;
                double nachKappung = 0;
                if ((ueMax != null) && (nachKappung > ueMax.Value))
                {
                    Result.IstGekappt = true;
                    double gekapped = nachKappung - ueMax.Value;
                    Result.Gekappt = gekapped;
                    nachKappung = ueMax.Value;
                    Result.NachKappung = ueMax.Value;
                }
                else
                {
                    Result.IstGekappt = false;
                }
                double nachEntnahme = nachKappung;
                nachEntnahme = nachEntnahme - Result.UeEntnommenArbeitszeit;
                Result.NachEntnahme = nachEntnahme;
            }
            else if (diffAzSoll < 0 & minusDifferenzAnrechnen)
            {
                // A negative difference is carried in full only when negative differences count.
                // Example: -6 h with 1 h withdrawn gives -7 h.
                Result.IstVerfallen = false;
                Result.Verfallen = 0;
                Result.NachVerfall = diffAzSoll;
                Result.IstGekappt = false;
                Result.NachKappung = diffAzSoll;
                Result.NachEntnahme = diffAzSoll - Result.UeEntnommenArbeitszeit;
            }
            else
            {
                // A zero difference, or a negative one that does not count, contributes nothing;
                // only the withdrawn hours reduce the month.
                Result.IstVerfallen = false;
                Result.Verfallen = 0;
                Result.NachVerfall = 0;
                Result.IstGekappt = false;
                Result.NachKappung = 0;
                Result.NachEntnahme = 0 - Result.UeEntnommenArbeitszeit;
            }


            //Wenn in einen Monat entnommen wird und das Standardkonto ins Negative läuft, dann wird die Differenz um den wert verringert
            //im Vormonat ist es bereits aufgefallen, dass wir die Standardkontorest von der Negativentnahmne abstreichen muessen, da wir das Standardkonto zuzuechschreiben haben.
            double akt = Result.StandardkontoVormonat + Result.NachEntnahme;
            if (ueKontoMax != null)
            {
                if (akt > ueKontoMax.Value)
                {
                    Result.IstVerfall_KontoMax = true;
                    Result.Verfall_KontoMax = akt - ueKontoMax.Value;
                    Result.StandardkontoAktuell = ueKontoMax.Value;
                }
                else
                {
                    Result.IstVerfall_KontoMax = false;
                    Result.Verfall_KontoMax = 0;
                    Result.StandardkontoAktuell = akt;
                }
            }
            else
            {
                // Without an account maximum the balance is taken as is and the account-maximum
                // fields are left as they were.
                Result.StandardkontoAktuell = akt;
            }
        }

        /// <summary>
        /// Ich ermittle hier die Ueberstunden des Monats (aktuell)
        /// </summary>
        /// <param name="ueUebertrag">Übertrag vom Vormonat</param>
        /// <param name="diffAzSoll">Differenz aus IST und SOLL</param>
        /// <param name="ueVerfall">Verfallengrenze</param>
        /// <param name="ueMax">Kappung Total immer vom IST</param>
        /// <param name="minusDifferenzAnrechnen">deprecated</param>
        /// <param name="ueKontoMax">Kappung Überstundenkonto</param>
        /// <param name="entnommeneUeberstunden">Ausbezahltes, genommenens, gutschrit, reduzierung</param>
        /// <param name="verfallenDaten">Verfallende Daten, deprecated</param>
        /// <returns></returns>
        public static UeberstundenMonatswerte BerechneUeberstundenAktuell(
            double ueUebertrag,
            double diffAzSoll, double ueVerfall, double? ueMax, bool minusDifferenzAnrechnen, double? ueKontoMax,
            UeberstundenEntnommen entnommeneUeberstunden, StringHashMap verfallenDaten)
        {
            // Builds a fresh result from the carry-over, the month difference and the withdrawals;
            // how forfeiture and capping are obtained depends on whether stored forfeiture data is
            // passed.
            UeberstundenMonatswerte Result = new UeberstundenMonatswerte();

            Result.MonatSollIstDiff = diffAzSoll;
            Result.UeAusgezahltArbeitszeit = entnommeneUeberstunden.AusbezahltArbeitszeit.TotalHours;
            Result.UeGenommenArbeitszeit = entnommeneUeberstunden.GenommenArbeitszeit.TotalHours;
            Result.UberstundenGutSchrift = entnommeneUeberstunden.UberstundenGutSchrift.TotalHours;
            Result.UberstundenReduzierung = entnommeneUeberstunden.UberstundenReduzierung.TotalHours;
            // Withdrawn hours are paid out plus taken plus reduction minus credit. Example: 2 h
            // paid, 4 h taken, 1 h reduction and 3 h credit give 4 h.
            Result.UeEntnommenArbeitszeit = (
                entnommeneUeberstunden.AusbezahltArbeitszeit.TotalHours +
                entnommeneUeberstunden.GenommenArbeitszeit.TotalHours +
                entnommeneUeberstunden.UberstundenReduzierung.TotalHours -
                entnommeneUeberstunden.UberstundenGutSchrift.TotalHours);
            // The carry-over is the balance the new account value starts from in
            // VerfallenDatenBerechnung.
            Result.StandardkontoVormonat = ueUebertrag;

            Result.EinstellungMonatVerfall = ueVerfall;

            //Verfallen Werte werden öfters im XAML-Bereich verwendet, einmal geholt sollte man diese werte auch speichern
            if (verfallenDaten != null)
            {
                // Stored data without a "Verfall" entry is computed with the normal rules and then
                // written back to the database row identified by its "id" entry.
                if (verfallenDaten.Value("Verfall") == null)
                {
                    //Monatsbericht ist noch nicht abgeschlossen, weil value("Verfall") nicht vorhanden ist.
                    //Überstunden nach den Rechenregeln im Develop ermitteln.
                    VerfallenDatenBerechnung(diffAzSoll, ueVerfall, ueMax, minusDifferenzAnrechnen, ueKontoMax, ref Result);

                    //UPDATE: verfallen,IstGekappt,Gekappt,Verfall_KontoMax,kontostand No condition
                    UeberstundenDB.UpdateVerfallenDaten(Result, verfallenDaten.Value("id").ToULongOrDefault());
                }
                else
                {
                    //Monatsbericht ist Abgeschlossen
                    //Überstunden aus dem in der Datenbank gespeicherten Datensatz verwenden.
                    Result.IstVerfallen = verfallenDaten.Value("IstVerfallen").ToBoolOrDefault(false);
                    // Stored amounts are in seconds and become hours by dividing by 3600; for
                    // example 18000 gives 5.0. The remaining steps are derived from them instead
                    // of being recomputed with the settings.
                    Result.IstGekappt = verfallenDaten.Value("IstGekappt").ToBoolOrDefault(false);
                    Result.Verfallen = (double)verfallenDaten.Value("Verfall").ToIntOrDefault() / 3600;
                    Result.Gekappt = (double)verfallenDaten.Value("Gekappt").ToIntOrDefault() / 3600;
                    Result.Verfall_KontoMax = (double)verfallenDaten.Value("Verfall_KontoMax").ToIntOrDefault() / 3600;
                    Result.IstVerfall_KontoMax = Result.Verfall_KontoMax > 0;
                    Result.NachVerfall = diffAzSoll - Result.Verfallen;
                    Result.NachKappung = Result.NachVerfall - Result.Gekappt;
                    Result.NachEntnahme = Result.NachKappung - Result.UeEntnommenArbeitszeit;
                    // The stored balance must be a boxed TimeSpan; the cast fails for any other
                    // type, and the stored value replaces any computed balance.
                    TimeSpan kontostandAbgeschlossen = (TimeSpan)verfallenDaten.Value("kontostand"); //hier ist der Wert richtig ermittelt worden
                    Result.StandardkontoAktuell = kontostandAbgeschlossen.TotalHours;
                }
            }
            else
            {
                //Monat ist noch NICHT abgeschlossen, keine Daten der SP vorhanden.
                VerfallenDatenBerechnung(diffAzSoll, ueVerfall, ueMax, minusDifferenzAnrechnen, ueKontoMax, ref Result);
            }
            return Result;
        }

        /// <summary>
        /// Fills the day columns shared by every row of a day; booking, balance and text columns
        /// are filled by the caller.
        /// </summary>
        private static DataRow NeueZeile(DataTable tableDaten, AuswertungMonatsberichtTagDto tag)
        {
            DataRow row = tableDaten.NewRow();
            row["tag"] = tag.tagesdatum;
            row["tagessumme"] = tag.Tagesarbeitszeit;
            row["tagessoll"] = tag.SollTagesarbeitszeit;
            row["tagesdiff"] = tag.DiffTagesarbeitszeit;
            row["keineArbeitszeitGeplant"] = tag.keineArbeitszeitGeplant;
            row["feiertag"] = tag.IsFeiertag;
            row["anwesenheit"] = tag.anwesenheit;
            row["abwesenheit"] = tag.abwesenheit;
            return row;
        }
        /// <summary>
        /// All columns start as DBNull; the caller sets only the week number, so the row marks the
        /// start of a calendar week.
        /// </summary>
        private static DataRow NeueWochenzeile(DataTable tableDaten)
        {
            return tableDaten.NewRow();
        }
        #endregion

        #region "Jahresverlaufbericht Konten"
        /// <summary>
        /// Erzeugt den Pdf-Bericht für Jahresverlauf/Konten
        /// </summary>
        public static StringHashMap GetJahresverlaufKontenPdf(AuswertungMonatsberichtParameter monatsberichtParameter)
        {
            // ermittelt die letzten Tage der Monate eines Jahres
            List<DateTime> procLetzterTagImMonat = new List<DateTime>();
            // The last day of each month is the day before the first of the following month;
            // December uses the first of the next year. In a leap year the February entry is the
            // 29th.
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 1, new DateTime(monatsberichtParameter.Monat.Year, 2, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 2, new DateTime(monatsberichtParameter.Monat.Year, 3, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 3, new DateTime(monatsberichtParameter.Monat.Year, 4, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 4, new DateTime(monatsberichtParameter.Monat.Year, 5, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 5, new DateTime(monatsberichtParameter.Monat.Year, 6, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 6, new DateTime(monatsberichtParameter.Monat.Year, 7, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 7, new DateTime(monatsberichtParameter.Monat.Year, 8, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 8, new DateTime(monatsberichtParameter.Monat.Year, 9, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 9, new DateTime(monatsberichtParameter.Monat.Year, 10, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 10, new DateTime(monatsberichtParameter.Monat.Year, 11, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 11, new DateTime(monatsberichtParameter.Monat.Year, 12, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(monatsberichtParameter.Monat.Year, 12, new DateTime(monatsberichtParameter.Monat.Year, 1, 1).AddYears(1).AddDays(-1).Day));

            Bericht report;
            DataSet data;
            DataTable tableDaten;
            DataTable tableInfo;

            report = new Bericht();
            // The yearly balance template is resolved with the same lookup as the other reports.
            string reportPath = GetBerichtePfad("JahresverlaufKontostaende.mrt");
            report.Report.Load(reportPath);

            data = new DataSet("ZEData");
            tableDaten = new DataTable("MOBDaten");

            tableDaten.Columns.Add(JAHRESVERLAUF_ZEITPUNKT, typeof(DateTime));
            tableDaten.Columns.Add(JAHRESVERLAUF_ZEITPUNKT_FORMATIERT, typeof(string));
            tableDaten.Columns.Add(JAHRESVERLAUF_KONTOSTAND_STND, typeof(double));

            foreach (DateTime letzterTagProMonat in procLetzterTagImMonat)
            {
                // One row per month with the standard account balance at the month's last day,
                // converted from decimal to double for the report.
                decimal kontostandStandardkonto = SingletonBusinessFacade.Instance.GetKontostandUeberstundenStandardkonto((long)monatsberichtParameter.mitarbeiterId, letzterTagProMonat);

                DataRow row = tableDaten.NewRow();
                row[JAHRESVERLAUF_ZEITPUNKT] = letzterTagProMonat;
                row[JAHRESVERLAUF_ZEITPUNKT_FORMATIERT] = letzterTagProMonat.ToShortDateString();
                row[JAHRESVERLAUF_KONTOSTAND_STND] = (double)kontostandStandardkonto;
                tableDaten.Rows.Add(row);
            }

            tableInfo = new DataTable("MOBMetadaten");
            tableInfo.Columns.Add(JAHRESVERLAUF_METADATEN_MITARBEITERNAME, typeof(string));
            tableInfo.Columns.Add(JAHRESVERLAUF_METADATEN_ABTEILUNG, typeof(string));
            tableInfo.Columns.Add(JAHRESVERLAUF_METADATEN_PERSONALNUMMER, typeof(string));
            tableInfo.Columns.Add(JAHRESVERLAUF_METADATEN_JAHR, typeof(string));

            DataRow rowInfo = tableInfo.NewRow();
            rowInfo[JAHRESVERLAUF_METADATEN_MITARBEITERNAME] = monatsberichtParameter.mitarbeiter.FullName;
            rowInfo[JAHRESVERLAUF_METADATEN_ABTEILUNG] = monatsberichtParameter.mitarbeiterAbteilung;
            rowInfo[JAHRESVERLAUF_METADATEN_PERSONALNUMMER] = monatsberichtParameter.mitarbeiterPersonalnummer;
            // The year is an integer but the column is a string, so the DataRow stores its text
            // form.
            rowInfo[JAHRESVERLAUF_METADATEN_JAHR] = monatsberichtParameter.Monat.Year;
            tableInfo.Rows.Add(rowInfo);

            data.Tables.Add(tableDaten);
            data.Tables.Add(tableInfo);

            report.Report.RegData("ZEData", data);
            report.Report.Dictionary.Synchronize();

            string retPath = Path.Combine(Path.GetTempPath(), "TmpMonatsbericht.pdf");

            report.Report.Compile();
            report.Report.Render();

            // No compliance mode is set here, so the PDF export uses the library's default
            // settings.
            StiPdfExportSettings printSettings = new StiPdfExportSettings();

            retPath = global::Evrolor.Common.FileUtil.GetUnusedPath(retPath);


            report.Report.ExportDocument(StiExportFormat.Pdf, retPath, printSettings);
            report.Report.Dictionary.Synchronize();

            StringHashMap retMap = new StringHashMap();
            retMap.Add("tempPath", retPath);
            retMap.Add("report", report.Report);

            return retMap;
        }


        /// <summary>
        /// Erzeugt den Pdf-Bericht für Jahresverlauf/Konten
        /// </summary>
        public static StringHashMap GetJahresverlaufKontenAbteilungPdf(AbteilungenMonat abtMonat)
        {
            Bericht report;
            DataSet data;
            DataTable tableDaten;
            DataTable tableInfo;

            report = new Bericht();
            string reportPath = GetBerichtePfad("JahresverlaufAbteilungenKontostaende.mrt");
            report.Report.Load(reportPath);

            data = new DataSet("ZEData");


            // ermittelt die letzten Tage der Monate eines Jahres
            List<DateTime> procLetzterTagImMonat = new List<DateTime>();
            // Same twelve month-end dates as in the single-employee yearly report.
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 1, new DateTime(abtMonat.Monat.Year, 2, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 2, new DateTime(abtMonat.Monat.Year, 3, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 3, new DateTime(abtMonat.Monat.Year, 4, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 4, new DateTime(abtMonat.Monat.Year, 5, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 5, new DateTime(abtMonat.Monat.Year, 6, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 6, new DateTime(abtMonat.Monat.Year, 7, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 7, new DateTime(abtMonat.Monat.Year, 8, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 8, new DateTime(abtMonat.Monat.Year, 9, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 9, new DateTime(abtMonat.Monat.Year, 10, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 10, new DateTime(abtMonat.Monat.Year, 11, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 11, new DateTime(abtMonat.Monat.Year, 12, 1).AddDays(-1).Day));
            procLetzterTagImMonat.Add(new DateTime(abtMonat.Monat.Year, 12, new DateTime(abtMonat.Monat.Year, 1, 1).AddYears(1).AddDays(-1).Day));


            // The header lists all departments by their ToString text, each followed by a space.
            StringBuilder sbAbteilungen = new StringBuilder();
            foreach (Abteilung abt in abtMonat.Abteilungen)
            {
                sbAbteilungen.Append(abt + " ");
            }

            tableDaten = new DataTable("MOBDaten");

            tableDaten.Columns.Add(MOB_METADATEN_ABTEILUNG, typeof(string));
            tableDaten.Columns.Add(MOB_METADATEN_MONAT, typeof(string));
            tableDaten.Columns.Add(JAHRESVERLAUF_ZEITPUNKT, typeof(DateTime));
            tableDaten.Columns.Add(JAHRESVERLAUF_ZEITPUNKT_FORMATIERT, typeof(string));
            tableDaten.Columns.Add("kontostandStandard", typeof(double));
            tableDaten.Columns.Add("kontostandSonder", typeof(double));

            // Produces twelve rows per department, ordered by month and then department; each row
            // sums the standard balances of all employees of the department at that month's end.
            // Example: two departments give 24 rows.
            foreach (DateTime letzterTagProMonat in procLetzterTagImMonat)
            {
                foreach (Abteilung abt in abtMonat.Abteilungen)
                {
                    DataRow rowDaten = tableDaten.NewRow();
                    rowDaten[MOB_METADATEN_ABTEILUNG] = abt.Bezeichnung;
                    // The month text is formatted with the current culture, so month names follow
                    // the running thread's language.
                    rowDaten[MOB_METADATEN_MONAT] = letzterTagProMonat.ToString("MMMM yyyy");
                    rowDaten[JAHRESVERLAUF_ZEITPUNKT] = letzterTagProMonat;
                    rowDaten[JAHRESVERLAUF_ZEITPUNKT_FORMATIERT] = letzterTagProMonat.ToShortDateString();

                    decimal kontostandStandard = 0;

                    foreach (Mitarbeiter ma in abt.Mitarbeiter)
                    {
                        decimal kontostandStandardMa = SingletonBusinessFacade.Instance.GetKontostandUeberstundenStandardkonto((long)ma.ID, letzterTagProMonat);
                        kontostandStandard += kontostandStandardMa;
                    }

                    // Only the standard balance column is filled; a department without employees
                    // gets 0.
                    rowDaten["kontostandStandard"] = (double)kontostandStandard;
                    tableDaten.Rows.Add(rowDaten);
                }
            }

            data.Tables.Add(tableDaten);

            tableInfo = new DataTable("MOBMetadaten");
            tableInfo.Columns.Add("ABTEILUNGSNAMEN", typeof(string));
            tableInfo.Columns.Add(JAHRESVERLAUF_METADATEN_JAHR, typeof(string));

            DataRow rowInfo = tableInfo.NewRow();
            rowInfo["ABTEILUNGSNAMEN"] = sbAbteilungen.ToString();
            rowInfo[JAHRESVERLAUF_METADATEN_JAHR] = abtMonat.Monat.Year;
            tableInfo.Rows.Add(rowInfo);

            data.Tables.Add(tableInfo);

            report.Report.RegData("ZEData", data);
            report.Report.Dictionary.Synchronize();

            string retPath = Path.Combine(Path.GetTempPath(), "TmpMonatsbericht.pdf");

            report.Report.Compile();
            report.Report.Render();

            StiPdfExportSettings printSettings = new StiPdfExportSettings();

            retPath = global::Evrolor.Common.FileUtil.GetUnusedPath(retPath);

            report.Report.ExportDocument(StiExportFormat.Pdf, retPath, printSettings);

            report.Report.Dictionary.Synchronize();
            StringHashMap retMap = new StringHashMap();

            retMap.Add("tempPath", retPath);
            retMap.Add("report", report.Report);

            return retMap;
        }


        #endregion
    }
}
