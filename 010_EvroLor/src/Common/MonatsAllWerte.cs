/*
 * Holds one month's working-time evaluation: target and actual time, overtime withdrawn, expired
 * and capped hours, the overtime account balance and leave figures. Each constructor fixes the
 * closing state. A closed-per-day month is rebuilt from stored day rows plus a summary record, a
 * closed month from a string-keyed map of expiry values, and an open month from withdrawal totals
 * only. VerfallenDatenBerechnung derives expired, capped and remaining hours and the balance from
 * Arbeitszeit, SollArbeitszeit, the withdrawal totals and the limits, so these must be set before
 * calling it. The Diff, Soll and Ist values are recomputed on every read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Common.Core;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.AbsenceManagement;

namespace Evrolor.Common
{
    public class MonatsAllWerte
    {
        /// <summary>
        /// Leaves Tage null, so AnzahlAbwesenheitTage can only be read once
        /// DayAnzahlAbwesenheitTage or Tage has been assigned.
        /// </summary>
        public MonatsAllWerte() { }
        public MonatsAllWerte(DateTime abgeschlossenAm)
        {
            this.AbgeschlossenAm = abgeschlossenAm;
        }

        /// <summary>
        /// Rebuilds a month closed per day. perDay may hold several rows for one date, one per
        /// booking. The first row of a date creates the day entry with its day totals, and the
        /// totals of later rows for that date are not read. Every row with a start time adds a
        /// booking, so two rows for the same day starting at 08:00 and 13:00 give one day with two
        /// bookings.
        /// </summary>
        public MonatsAllWerte(MetaZeitbuchungMonatsabschluss meta, List<ZeitbuchungMonatsabschluss> perDay, List<ZuschlagProTag> zuschlegeProTag, TimeSpan vorMonatTax, TimeSpan vorMonatTaxFree)
        {
            abschlissenTyp = AbschlissenTyp.GeschlossenProTag;
            Tage = new List<AuswertungMonatsberichtTagDto>();
            AuswertungMonatsberichtTagDto dayOfMonth;
            foreach (var day in perDay)
            {
                // Matches on the date part only, so rows for the same day with different time
                // parts share one entry.
                if (Tage.Any(t => t.tagesdatum.Date == day.Tag.Date))
                {
                    dayOfMonth = Tage.Find(t => t.tagesdatum.Date == day.Tag.Date);
                }
                else
                {
                    dayOfMonth = new AuswertungMonatsberichtTagDto(null)
                    {
                        tagesdatum = day.Tag,
                        SollTagesarbeitszeit = day.Tagessoll,
                        Tagesarbeitszeit = day.Tagesist,
                        //Arbeitszeit
                        keineArbeitszeitGeplant = day.KeineAZ,
                        DauerAutomatischerPausenabzug = day.AutoPause,
                        DayTotalAbgefeiert = day.TotalAbgefeiert,
                        DayTotalAusgezahlt = day.TotalAusgezahlt,
                        DayTotalGutschrift = day.TotalGutschrift,
                        DayTotalReduzierung = day.TotalReduzierung,
                        DayAnwesenheit = day.Anwesenheit,
                        DayAbwesenheit = day.Abwesenheit,
                        DayAbwesenheitDetail = day.AbwesenheitDetail,
                        DayAnwesenheitDetail = day.AnwesenheitDetail,
                        dayHinweis = day.Hinweis,
                    };

                    // A blank holiday name leaves Feiertage as the DTO constructor set it.
                    if (!string.IsNullOrWhiteSpace(day.feiertagName))
                    {
                        dayOfMonth.Feiertage = new CalendarDate();
                        dayOfMonth.Feiertage.Name = day.feiertagName;
                    }
                    Tage.Add(dayOfMonth);
                }

                // A row without a start time adds no booking. When Von has a value, Bis must have
                // one too, otherwise Bis.Value throws.
                if (day.Von.HasValue)
                {
                    dayOfMonth.zeitbuchungen.Add(new Zeitbuchung
                    {
                        von = day.Von.Value,
                        bis = day.Bis.Value,
                        zeittyp = new ZeitTyp()
                        {
                            Id = day.Zeittyp,
                            Bezeichnung = day.Zeittyptext,
                        },
                        korrekturbuchung = day.IsKorrektur,
                    });
                }
            }

            // Month totals and limits are copied from the stored summary and not recomputed from
            // the day rows. Setting DayAnzahlAbwesenheitTage makes AnzahlAbwesenheitTage return
            // the stored count whenever it is non-null.
            AnzahlFeiertage = meta.AnzahlFeiertage;
            DayAnzahlAbwesenheitTage = meta.AbwesenheitTage;
            SollArbeitszeit = meta.SollAZ;
            Arbeitszeit = meta.IstAZ;
            Pausenzeit = meta.MonatPauseZeit;
            AutomPausenabzuege = meta.AutoPauseAbzuege;
            MinusDiffAnrechnen = meta.minusDifferenzAnrechnen;
            UeberstundenVerfall = meta.UeberstundenVerfall;
            UeberstundenkontoMax = meta.UeberstundenktoMax;
            UeberstundenMax = meta.UeberstundenMax;
            UeberstundenAusbezahlt = meta.UeberstundenAuszAZ;
            UberstundenGutSchrift = meta.UeberstundenGutsch;
            UeberstundenGenommen = meta.UeberstundenAbfeAZ;
            UeberstundenReduzierung = meta.UeberstundenReduz;
            UeberstundenAusZuschlageTax = meta.UeberstundenAusZuschlageTax;
            UeberstundenAusZuschlageTaxFree = meta.UeberstundenAusZuschlageTaxFree;
            ZuschlageZahlungTax = meta.ZuschlageBezahlenTax;
            ZuschlageZahlungTaxFree = meta.ZuschlageBezahlenTaxFree;
            IstVerfall_KontoMax = meta.UeberstundenktoIsGek;
            Verfall_KontoMax = meta.UeberstundenktoGekRest;
            IstVerfallen = meta.UeberstundenIsVerfall;
            IstGekappt = meta.UeberstundenIsGekappt;
            Gekappt = meta.UeberstundenGekappt;
            StandardkontoAktuell = meta.UeberstundenAkt;
            Kommentar = meta.Kommentar;
            IsZuschlagAktiv = meta.IsZuschlagAktiv;
            AbgeschlossenAm = meta.AbschlussDatum;
            // Surcharge values are built for the summary's employee id and the year and month of
            // meta.Monat. The previous-month carry-overs are set afterwards on the created object.
            this.ZuschlagWerte = new ZuschlagWerte(zuschlegeProTag, meta.MitarbeiterID, meta.Monat.Year, meta.Monat.Month);
            this.ZuschlagWerte.VorMonatTax = vorMonatTax;
            this.ZuschlagWerte.VorMonatTaxFree = vorMonatTaxFree;

            vyInfo = new VacationYearStatistics
            {
                CarriedLeave = meta.UrlaubRestVorjahr,
                AnnualLeave = meta.UrlaubJahr,
                SpecialLeave = meta.UrlaubSonder,
                _LeaveSubstractionsApprovedUptoDueDate = meta.UrlaubGenehmigtAkt,
                _LeaveSubstractionsApprovedAfterDueDate = meta.UrlaubGenehmigtRest,
                _LeaveSubtractionsRequested = meta.UrlaubBeantragt,
                _LeaveEntitlement = meta.UrlaubGesamtanspruch,
                _LeaveRemaining = meta.UrlaubRest,
            };
        }

        /// <summary>
        /// Rebuilds a closed month from the expiry map. Every TimeSpan is stored as decimal hours,
        /// so 1:30 becomes 1.5. Arbeitszeit and SollArbeitszeit are not set here and stay zero.
        /// </summary>
        public MonatsAllWerte(StringHashMap verfallenDaten, TimeSpan ausgezahlt, TimeSpan gutSchrift, TimeSpan genommen, TimeSpan reduzierung, TimeSpan ausZuschlageTax, TimeSpan ausZuschlageTaxFree, TimeSpan zuschlageZahlungTax, TimeSpan zuschlageZahlungTaxFree)
        {
            abschlissenTyp = AbschlissenTyp.Geschlossen;
            UeberstundenAusbezahlt = ausgezahlt.TotalHours;
            UeberstundenGenommen = genommen.TotalHours;
            UberstundenGutSchrift = gutSchrift.TotalHours;
            UeberstundenReduzierung = reduzierung.TotalHours;
            UeberstundenAusZuschlageTax = ausZuschlageTax.TotalHours;
            UeberstundenAusZuschlageTaxFree = ausZuschlageTaxFree.TotalHours;
            ZuschlageZahlungTax = zuschlageZahlungTax.TotalHours;
            ZuschlageZahlungTaxFree = zuschlageZahlungTaxFree.TotalHours;

            // Without a "Verfall" entry the constructor stops here. Expiry, capping, NachEntnahme,
            // the balance, the closing date and the comment then keep their default values.
            if (verfallenDaten.Value("Verfall") == null)
            {
                return;
            }

            IstVerfallen = verfallenDaten.Value("IstVerfallen").ToBoolOrDefault(false);
            IstGekappt = verfallenDaten.Value("IstGekappt").ToBoolOrDefault(false);
            // The map holds seconds, so each value is divided by 3600 to give hours. For example,
            // 5400 becomes 1.5.
            Verfallen = verfallenDaten.Value("Verfall").ToIntOrDefault() / 3600d;
            Gekappt = verfallenDaten.Value("Gekappt").ToIntOrDefault() / 3600d;
            Verfall_KontoMax = verfallenDaten.Value("Verfall_KontoMax").ToIntOrDefault() / 3600d;
            // The flag is derived from the amount, not read from the map.
            IstVerfall_KontoMax = Verfall_KontoMax > 0;

            // DiffArbeitszeit is still zero at this point, so this is the withdrawal total minus
            // capped and expired hours.
            NachEntnahme = DiffArbeitszeit.TotalHours + UeEntnommenArbeitszeit - Gekappt - Verfallen;
            // Direct unboxing: the "kontostand" entry must be a boxed TimeSpan, otherwise the cast
            // throws.
            var kontostand = (TimeSpan)verfallenDaten.Value("kontostand");
            StandardkontoAktuell = kontostand.TotalHours;

            // Checks for the key first, so a missing closing date leaves AbgeschlossenAm as null.
            if (verfallenDaten.ContainsKey("abgeschlossenAm"))
            {
                AbgeschlossenAm = verfallenDaten.Value("abgeschlossenAm").ToDateTimeOrNull();
            }
            Kommentar = verfallenDaten.Value("kommentar").ToStringOrDefault();
        }


        /// <summary>
        /// Open month: only the withdrawal totals are set, in hours. Expiry, capping and balance
        /// come later from VerfallenDatenBerechnung.
        /// </summary>
        public MonatsAllWerte(TimeSpan ausgezahlt, TimeSpan gutSchrift, TimeSpan genommen, TimeSpan reduzierung, TimeSpan ausZuschlageTax, TimeSpan ausZuschlageTaxFree, TimeSpan zuschlageZahlungTax, TimeSpan zuschlageZahlungTaxFree)
        {
            abschlissenTyp = AbschlissenTyp.Offen;
            UeberstundenAusbezahlt = ausgezahlt.TotalHours;
            UeberstundenGenommen = genommen.TotalHours;
            UberstundenGutSchrift = gutSchrift.TotalHours;
            UeberstundenReduzierung = reduzierung.TotalHours;
            UeberstundenAusZuschlageTax = ausZuschlageTax.TotalHours;
            UeberstundenAusZuschlageTaxFree = ausZuschlageTaxFree.TotalHours;
            ZuschlageZahlungTax = zuschlageZahlungTax.TotalHours;
            ZuschlageZahlungTaxFree = zuschlageZahlungTaxFree.TotalHours;
        }

        /// <summary>
        /// Set only by the constructors and read by IstAbgeschlossen.
        /// </summary>
        AbschlissenTyp abschlissenTyp { get; set; }

        public bool IstAbgeschlossen
        {
            get
            {
                // Both closed variants count as closed. Offen and any other value count as not
                // closed.
                return abschlissenTyp == AbschlissenTyp.Geschlossen || abschlissenTyp == AbschlissenTyp.GeschlossenProTag;
            }
        }

        public DateTime? AbgeschlossenAm { get; set; }

        public List<AuswertungMonatsberichtTagDto> Tage { get; set; }

        public double AnzahlFeiertage { get; set; }
        /// <summary>
        /// Stored absence-day count. When it is null, AnzahlAbwesenheitTage counts from Tage
        /// instead.
        /// </summary>
        public double? DayAnzahlAbwesenheitTage { get; set; }
        public bool NeedRecalculation { get; set; }
        /// <summary>Whether the employee's overtime is paid out.</summary>
        public bool UeberstundenAuszahlen { get; set; }
        /// <summary>
        /// Counts absence days in halves. A day gets 0.5 if some entry covers the morning and 0.5
        /// if some entry covers the afternoon, and ALL_DAY covers both. The flags are booleans, so
        /// MORNING plus ALL_DAY on one day still gives 1.0. Holidays and days without planned work
        /// count 0 whatever their entries are.
        /// </summary>
        public double AnzahlAbwesenheitTage
        {
            get
            {
                if (this.DayAnzahlAbwesenheitTage.HasValue)
                {
                    return this.DayAnzahlAbwesenheitTage.Value;
                }
                else
                {
                    // recalculate
                    double anzahlAbw = 0;
                    foreach (var tag in this.Tage)
                    {
                        // Halbe Urlaubstage hinzufügen
                        var morning = false;
                        var afternoon = false;
                        foreach (var ab in tag.CalendarEntrysDaten.AbwEintraege(tag.tagesdatum))
                        {
                            if (ab.EntryDayTime.ID == "ALL_DAY")
                            {
                                if (!tag.IsFeiertag && !tag.keineArbeitszeitGeplant)
                                {
                                    morning = true;
                                    afternoon = true;
                                }
                            }
                            else if (ab.EntryDayTime.ID == "MORNING")
                            {
                                if (!tag.IsFeiertag && !tag.keineArbeitszeitGeplant)
                                    morning = true;
                            }
                            else if (ab.EntryDayTime.ID == "AFTERNOON")
                            {
                                // Nachmittag Abwesend
                                if (!tag.IsFeiertag && !tag.keineArbeitszeitGeplant)
                                    afternoon = true;
                            }
                        }

                        if (morning)
                        {
                            anzahlAbw += 0.5;
                        }

                        if (afternoon)
                        {
                            anzahlAbw += 0.5;
                        }
                    }
                    return anzahlAbw;
                }
            }
        }

        public TimeSpan SollArbeitszeit { get; set; }

        /// <summary>
        /// Total target hours rounded to a whole number with midpoint-to-even rounding, so 7.5
        /// gives 8 and 6.5 gives 6. The minutes and seconds are the TimeSpan components.
        /// </summary>
        public double SollStunden { get { return Math.Round(this.SollArbeitszeit.TotalHours, 0); } }
        public int SollMinuten { get { return this.SollArbeitszeit.Minutes; } }
        public int SollSekunden { get { return this.SollArbeitszeit.Seconds; } }

        public TimeSpan Arbeitszeit { get; set; }

        /// <summary>
        /// Same derivation as the Soll values, applied to the actual time.
        /// </summary>
        public double IstStunden { get { return Math.Round(this.Arbeitszeit.TotalHours, 0); } }
        public int IstMinuten { get { return this.Arbeitszeit.Minutes; } }
        public int IstSekunden { get { return this.Arbeitszeit.Seconds; } }

        public double Pausenzeit { get; set; }
        public double AutomPausenabzuege { get; set; }

        public ZuschlagWerte ZuschlagWerte { get; set; }

        public double UeberstundenUebertrag { get; set; }
        public bool MinusDiffAnrechnen { get; set; }
        public double UeberstundenVerfall { get; set; }
        public double? UeberstundenkontoMax { get; set; }
        public double? UeberstundenMax { get; set; }

        /// <summary>
        /// Negative when the actual time is below target. For example, 160 actual hours against 168
        /// target gives −8 hours.
        /// </summary>
        public TimeSpan DiffArbeitszeit
        {
            get { return this.Arbeitszeit - this.SollArbeitszeit; }
        }

        /// <summary>
        /// For negative spans the components keep the sign. −1:30 gives DiffMinuten −30, and
        /// DiffStunden rounds −1.5 to −2.
        /// </summary>
        public double DiffStunden { get { return Math.Round(this.DiffArbeitszeit.TotalHours, 0); } }
        public int DiffMinuten { get { return this.DiffArbeitszeit.Minutes; } }
        public int DiffSekunden { get { return this.DiffArbeitszeit.Seconds; } }
        public double DiffArbeitszeitInMinuten { get { return this.DiffArbeitszeit.TotalMinutes; } }

        public double UeberstundenAusbezahlt { get; set; }
        public double UberstundenGutSchrift { get; set; }
        public double UeberstundenGenommen { get; set; }
        public double UeberstundenReduzierung { get; set; }

        public double UeberstundenAusZuschlageTax { get; set; }
        public double UeberstundenAusZuschlageTaxFree { get; set; }
        public double ZuschlageZahlungTax { get; set; }
        public double ZuschlageZahlungTaxFree { get; set; }

        /// <summary>
        /// Sums the six withdrawal kinds in hours. ZuschlageZahlungTax and ZuschlageZahlungTaxFree
        /// are not part of it.
        /// </summary>
        public double UeEntnommenArbeitszeit
        {
            get { return UeberstundenAusbezahlt + UeberstundenGenommen + UberstundenGutSchrift + UeberstundenReduzierung + UeberstundenAusZuschlageTax + UeberstundenAusZuschlageTaxFree; }
        }
        public bool IstVerfallen { get; set; }

        public bool IstGekappt { get; set; }
        public double Gekappt { get; set; }
        public double StandardkontoAktuell { get; set; }
        public bool IstVerfall_KontoMax { get; set; }
        public double Verfall_KontoMax { get; set; }
        public double NachEntnahme { get; set; }
        public string Kommentar { get; set; }
        public bool? IsZuschlagAktiv { get; set; }
        public double Verfallen { get; set; }

        public VacationYearStatistics vyInfo { get; set; }

        /// <summary>
        /// Derives expiry, capping, the remainder after withdrawal and the balance. Example: diff
        /// 12, withdrawn 3, UeberstundenVerfall 10, UeberstundenMax 4, carry-over 20,
        /// UeberstundenkontoMax 22. Expired is min(10, 12) = 10. Available is 12 + 3 − 10 = 5,
        /// capped to 4, so Gekappt is 1. NachEntnahme is 12 + 3 − 1 − 10 = 4. The balance is
        /// min(22, 24) = 22, and Verfall_KontoMax is 2.
        /// </summary>
        public void VerfallenDatenBerechnung(bool isAbgeschlossen)
        {
            // berechnung
            var verfallen = Math.Min(this.UeberstundenVerfall, Math.Max(0d, this.DiffArbeitszeit.TotalHours));
            this.IstVerfallen = verfallen > 0;
            this.Verfallen = verfallen;

            // When UeberstundenMax is null, Gekappt and IstGekappt keep their previous values.
            if (UeberstundenMax != null) // Wenn Kappung gesetzt ist
            {
                var maxMoeglich = Math.Min(UeberstundenMax.Value, DiffArbeitszeit.TotalHours + UeEntnommenArbeitszeit - Verfallen);
                this.Gekappt = DiffArbeitszeit.TotalHours + UeEntnommenArbeitszeit - maxMoeglich - Verfallen;
                this.IstGekappt = Gekappt > 0;
            }

            // A negative difference is not carried over unless MinusDiffAnrechnen is set. In that
            // case nothing counts as expired or capped, and only the withdrawals remain.
            if (this.DiffArbeitszeitInMinuten < 0 && !this.MinusDiffAnrechnen)
            {
                // Negative Arbeitszeit werden auf den Folgemonat nicht übernommen und negative Übernahmen zählen nicht als "Verfallen"
                Verfallen = 0d;
                IstVerfallen = false;
                Gekappt = 0d;
                IstGekappt = false;
                NachEntnahme = UeEntnommenArbeitszeit;
            }
            else // Wenn Spalte gesetzt ist sollen minus Zeiten ja angerechnet werden
            {
                NachEntnahme = DiffArbeitszeit.TotalHours + UeEntnommenArbeitszeit - Gekappt - Verfallen;
            }

            // A closed month keeps its stored balance. Only an open month recomputes it, capped at
            // UeberstundenkontoMax when set and rounded through TimeSpanUtil.RoundMinutes.
            if (!isAbgeschlossen)
            {
                if (UeberstundenkontoMax != null)
                {
                    this.StandardkontoAktuell = TimeSpanUtil.RoundMinutes(TimeSpan.FromHours(Math.Min(this.UeberstundenkontoMax.Value, this.UeberstundenUebertrag + NachEntnahme))).TotalHours;
                }
                else
                {
                    this.StandardkontoAktuell = TimeSpanUtil.RoundMinutes(TimeSpan.FromHours(this.UeberstundenUebertrag + NachEntnahme)).TotalHours;
                }
            }

            // Carry-over plus remainder minus the balance: the hours lost to the account ceiling.
            // For a closed month this uses the stored balance.
            Verfall_KontoMax = UeberstundenUebertrag + NachEntnahme - StandardkontoAktuell;
            IstVerfall_KontoMax = Verfall_KontoMax > 0;
        }
    }
}
