/*
 * Holds one day's figures, keyed by the public field tagesdatum, and reads that day's calendar
 * entries from the CalendarEntrysTagesDaten passed to the constructor. Most values come in pairs:
 * a settable Day* override and a getter that returns the override when it has a value and
 * otherwise computes the result from the entries. Overtime entries fall into four categories
 * (IsZeAbsenceDays, IstAusZahlung, IstGutSchrift, IstReduzierung), and each category is summed
 * into a Total* value that feeds KumTagesDiff and the detail texts. GetEntrysDetails builds those
 * texts either with formatted times or, when given null, as templates with placeholders {0} to
 * {3}, which the Day*Detail properties later fill from the four totals. Set tagesdatum before
 * reading any computed member, because every lookup uses it.
 */
using EvroLor.Utils;
using Evrolor.Common;
using Evrolor.Common.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Evrolor.Zeiterfassung.Data
{
    public class AuswertungMonatsberichtTagDto
    {
        /// <summary>
        /// Stores only the day data; tagesdatum is a separate public field and stays
        /// DateTime.MinValue until a caller assigns it.
        /// </summary>
        public AuswertungMonatsberichtTagDto(CalendarEntrysTagesDaten calendarEntrysDaten)
        {
            this.calendarEntrysDaten = calendarEntrysDaten;
        }

        /// <summary>
        /// Assigned only in the constructor and read through CalendarEntrysDaten by every
        /// entry-based getter, so a null here makes those getters throw.
        /// </summary>
        private CalendarEntrysTagesDaten calendarEntrysDaten;

        public CalendarEntrysTagesDaten CalendarEntrysDaten
        {
            get { return calendarEntrysDaten; }
        }


        /// <summary>
        /// Null means the day is no holiday; FeiertagName, IsFeiertag, feiertag and istHalbFeiertag
        /// all derive from this one reference.
        /// </summary>
        public CalendarDate Feiertage { get; set; }

        /// <summary>
        /// Returns an empty string rather than null when there is no holiday, so DetailsKummuliert
        /// can test it with IsNullOrWhiteSpace and skip it.
        /// </summary>
        public String FeiertagName
        {
            get
            {
                if (Feiertage == null)
                {
                    return string.Empty;
                }
                else
                {
                    return Feiertage.Name;
                }
            }
        }

        

        /// <summary>
        /// True only on the week's last day as DateTimeUtil.GetLastDayOfWeek reports it for the
        /// current culture; the check is exact DateTime equality, so the time of day of tagesdatum
        /// is compared as well.
        /// </summary>
        public bool IsWochensumme
        {
            get { return DateTimeUtil.GetLastDayOfWeek(tagesdatum, System.Globalization.CultureInfo.CurrentCulture) == tagesdatum; }
        }

        /// <summary>
        /// Set by callers; no member of this class reads it.
        /// </summary>
        public bool WeekRow { get; set; }

        /// <summary>Sick day, vacation day, and the summed standby rates of the day's approved standby entries.</summary>
        public bool IsSickDay { get; set; }
        public bool IsVacationDay { get; set; }
        public decimal StandByDaySum { get; set; }

        /// <summary>
        /// Week number from the current culture's calendar, week rule and first weekday, so it
        /// changes with the thread culture. Under en-US (FirstDay rule, Sunday) January 1 is always
        /// week 1, while a FirstFourDayWeek culture with Monday first puts a Friday January 1 into
        /// week 52 or 53 of the previous year.
        /// </summary>
        public int KW
        {
            get
            {
                System.Globalization.DateTimeFormatInfo dateTimeInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                return (dateTimeInfo.Calendar.GetWeekOfYear(tagesdatum, dateTimeInfo.CalendarWeekRule, dateTimeInfo.FirstDayOfWeek));
            }

        }

        /// <summary>
        /// Computed from the day's absence entries, true if any has Type.IsSickness; it does not
        /// read the IsSickDay property, which only callers set.
        /// </summary>
        public bool istKrankheitTag
        {
            get
            {
                return CalendarEntrysDaten.AbwEintraege(tagesdatum).Exists((CalendarEntry c) => c.Type.IsSickness);
            }
        }



        public bool IsFeiertag
        {
            get { return Feiertage != null; }
        }

        /// <summary>
        /// Same as IsFeiertag.
        /// </summary>
        public bool feiertag
        {
            get { return IsFeiertag; }
        }

        /// <summary>
        /// Any non-zero VacationSubtractionValue counts, so 0.5 and 1 both give true; no holiday,
        /// or a value of exactly 0, gives false.
        /// </summary>
        public bool istHalbFeiertag
        {
            get 
            {
                if (Feiertage == null)
                {
                    return false;
                }
                else if (Feiertage.VacationSubtractionValue == (decimal)0.0)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
        }

        /// <summary>
        /// When set, overrides the attendance lookup in anwesenheit; leaving it null falls back to
        /// the entries of tagesdatum.
        /// </summary>
        public bool? DayAnwesenheit { get; set; }
        public bool anwesenheit
        {

            get
            {
                if (DayAnwesenheit.HasValue)
                {
                    return DayAnwesenheit.Value;
                }
                else
                {
                    return CalendarEntrysDaten.IsAnwesenheit(tagesdatum);

                };
            }
        }
       

        /// <summary>
        /// Same override rule as DayAnwesenheit, used by abwesenheit.
        /// </summary>
        public bool? DayAbwesenheit { get; set; }
            
        public bool abwesenheit
        {

            get
            {
                if (DayAbwesenheit.HasValue)
                {
                    return DayAbwesenheit.Value;
                }
                else
                {
                    return CalendarEntrysDaten.IsAbwesenheit(tagesdatum);

                };
            }
        }


        

        /// <summary>
        /// True for any non-zero payout total, negative ones included, because the comparison is
        /// against TimeSpan.Zero.
        /// </summary>
        public bool IsAusGezahtl
        {
            get { return TotalAusgezahlt != TimeSpan.Zero; }
        }

        /// <summary>
        /// Filters the entries for the given day by category. The three methods below do the same
        /// for IstAusZahlung, IstGutSchrift and IstReduzierung, and each call builds a new list.
        /// </summary>
        public List<CalendarEntry> GenommenEintraege(DateTime referenzTagAnfang)
        {         
            return this.CalendarEntrysDaten.GetForEinTag(referenzTagAnfang).Where(ce => ce.Type.IsZeAbsenceDays).ToList();
        }

        public List<CalendarEntry> AusgezahltEintraege(DateTime referenzTagAnfang)
        {
            return this.CalendarEntrysDaten.GetForEinTag(referenzTagAnfang).Where(ce => ce.Type.IstAusZahlung).ToList();
        }

        public List<CalendarEntry> GutschriftEintraege(DateTime referenzTagAnfang)
        {
            return this.CalendarEntrysDaten.GetForEinTag(referenzTagAnfang).Where(ce => ce.Type.IstGutSchrift).ToList();
        }

        public List<CalendarEntry> ReduzierungEintraege(DateTime referenzTagAnfang)
        {
            return this.CalendarEntrysDaten.GetForEinTag(referenzTagAnfang).Where(ce => ce.Type.IstReduzierung).ToList();
        }

        /// <summary>
        /// Write-only overrides for the four Total* getters. A set value is returned as is and the
        /// entries are not read; null means the total is computed from the entries.
        /// </summary>
        public TimeSpan? DayTotalAbgefeiert { private get; set; }
        public TimeSpan? DayTotalAusgezahlt { private get; set; }

        public TimeSpan? DayTotalGutschrift { private get; set; }

        public TimeSpan? DayTotalReduzierung { private get; set; }

        /// <summary>
        /// Sums OverTimeMinutes of the day's IsZeAbsenceDays entries; entries of 90 and 30 minutes
        /// give 2 hours. The other three totals follow the same pattern for their own category.
        /// </summary>
        public TimeSpan TotalAbgefeiert
        {
            get 
            {
                if (DayTotalAbgefeiert.HasValue)
                {
                    return DayTotalAbgefeiert.Value;
                }
                else
                {
                    return TimeSpan.FromMinutes(GenommenEintraege(tagesdatum).Sum(e => e.OverTimeMinutes));
                }
            
            }
        }

        public TimeSpan TotalAusgezahlt
        {
            get 
            {
                if (DayTotalAusgezahlt.HasValue)
                {
                    return DayTotalAusgezahlt.Value;
                }
                else
                {
                    return TimeSpan.FromMinutes(AusgezahltEintraege(tagesdatum).Sum(e => e.OverTimeMinutes));
                }
            }
        }

        public TimeSpan TotalGutschrift
        {
            get
            {
                if (DayTotalGutschrift.HasValue)
                {
                    return DayTotalGutschrift.Value;
                }
                else
                {
                    return TimeSpan.FromMinutes(GutschriftEintraege(tagesdatum).Sum(e => e.OverTimeMinutes));
                }
            }
        }

        public TimeSpan TotalReduzierung
        {
            get
            {
                if (DayTotalReduzierung.HasValue)
                {
                    return DayTotalReduzierung.Value;
                }
                else
                {
                    return TimeSpan.FromMinutes(ReduzierungEintraege(tagesdatum).Sum(e => e.OverTimeMinutes));
                }
            }
        }

        /// <summary>
        /// Joins the holiday name, the attendance details and the absence details in that order,
        /// with Environment.NewLine only between non-empty parts. A holiday with only absence text
        /// gives two lines, and a day with none of the three gives an empty string. Both detail
        /// texts are built first, so their entry lookups run even when the texts turn out empty.
        /// </summary>
        public string DetailsKummuliert(bool isIndustrieZeit)
        {
            StringBuilder rueckgabe = new StringBuilder();

            string abwesenheitDetails = AbwesenheitsdetailsKummuliert(isIndustrieZeit);
            string anwesenheitDetails = AnwesenheitsEntryDetailsKumuliert(isIndustrieZeit);

            bool addedSomething = false;

            if (!String.IsNullOrWhiteSpace(FeiertagName))
            {
                rueckgabe.Append(FeiertagName);
                addedSomething = true;
            }

            if (anwesenheitDetails.Length > 0)
            {
                if (addedSomething)
                {
                    rueckgabe.Append(Environment.NewLine);
                }
                rueckgabe.Append(anwesenheitDetails);
                addedSomething = true;
            }

            if (abwesenheitDetails.Length > 0)
            {
                if (addedSomething)
                {
                    rueckgabe.Append(Environment.NewLine);
                }
                rueckgabe.Append(abwesenheitDetails);
            }

            return rueckgabe.ToString();
        }

        /// <summary>
        /// Format template that replaces the absence entry lookup. Its placeholders {0} to {3}
        /// receive the formatted TotalAbgefeiert, TotalAusgezahlt, TotalGutschrift and
        /// TotalReduzierung, which is the same numbering GetEntrysDetails writes when
        /// isIndustrieZeit is null.
        /// </summary>
        public string DayAbwesenheitDetail { get; set; }
        public string AbwesenheitsdetailsKummuliert(bool? isIndustrieZeit)
        {
            // While a template is set, isIndustrieZeit must have a value, because .Value is read
            // for each of the four times and throws InvalidOperationException on null.
            if (DayAbwesenheitDetail != null)
            {
                return String.Format(DayAbwesenheitDetail, TimeSpanUtil.getTimespanFormatted(TotalAbgefeiert, isIndustrieZeit.Value),
                    TimeSpanUtil.getTimespanFormatted(TotalAusgezahlt, isIndustrieZeit.Value),
                    TimeSpanUtil.getTimespanFormatted(TotalGutschrift, isIndustrieZeit.Value),
                    TimeSpanUtil.getTimespanFormatted(TotalReduzierung, isIndustrieZeit.Value)
                    );
            }
            else
            {
                // Without a template the text is built from the absence entries of tagesdatum;
                // passing null here yields a template instead of formatted times.
                var Entrys = CalendarEntrysDaten.AbwEintraege(tagesdatum);
                return GetEntrysDetails(Entrys, isIndustrieZeit);
            }
            

            
        }

        /// <summary>
        /// The absence details as a template: the overtime times stay placeholders {0} to {3}.
        /// </summary>
        public string AbwesenheitsdetailsKummuliert()
        {
            return AbwesenheitsdetailsKummuliert(null);
        }

        /// <summary>
        /// The absence details with the times in hours and minutes.
        /// </summary>
        public string abwesenheitsdetailsKummuliert
        {
            get { return AbwesenheitsdetailsKummuliert(false); }
        }

        /// <summary>
        /// Attendance counterpart of DayAbwesenheitDetail, with the same placeholder order and the
        /// same need for a non-null isIndustrieZeit while it is set.
        /// </summary>
        public string DayAnwesenheitDetail { get; set; }
        public string AnwesenheitsEntryDetailsKumuliert(bool? isIndustrieZeit)
        {
            if (DayAnwesenheitDetail != null)
            {
                return String.Format(DayAnwesenheitDetail, TimeSpanUtil.getTimespanFormatted(TotalAbgefeiert, isIndustrieZeit.Value),
                    TimeSpanUtil.getTimespanFormatted(TotalAusgezahlt, isIndustrieZeit.Value),
                    TimeSpanUtil.getTimespanFormatted(TotalGutschrift, isIndustrieZeit.Value),
                    TimeSpanUtil.getTimespanFormatted(TotalReduzierung, isIndustrieZeit.Value)
                    );
            }
            else
            {
                // Falls back to the attendance entries of tagesdatum.
                var Entrys = CalendarEntrysDaten.AnwEintraege(tagesdatum);
                return GetEntrysDetails(Entrys, isIndustrieZeit);
            }
        }


        /// <summary>
        /// The attendance details as a template: the overtime times stay placeholders {0} to {3}.
        /// </summary>
        public string AnwesenheitsEntryDetailsKumuliert()
        {
            return AnwesenheitsEntryDetailsKumuliert(null);
        }

        /// <summary>
        /// The attendance details with the times in hours and minutes.
        /// </summary>
        public string anwesenheitsdetailsKummuliert
        {
            get { return AnwesenheitsEntryDetailsKumuliert(false); }
        }

        /// <summary>
        /// Lists each overtime category at most once. The first entry with non-zero OverTimeMinutes
        /// in a category adds its DisplayText together with that category's day total rather than
        /// its own minutes, and later entries of the same category are skipped. For example, two
        /// IstGutSchrift entries of 60 and 30 minutes give one line that shows TotalGutschrift, 90
        /// minutes. Categories are tested in a fixed order, so an entry flagged for two categories
        /// lands in the first.
        /// </summary>
        private string GetEntrysDetails(List<CalendarEntry> entrys, bool? isIndustrieZeit)
        {

            StringBuilder rueckgabe = new StringBuilder();

            bool abgefeiertHinzu = false;
            bool ausgezahltHinzu = false;
            bool addedSomething = false;
            bool gutschriftHinzu = false;
            bool reduzierungHinzu = false;

            foreach (var eintrag in entrys)
            {
                // Entries with overtime minutes go to the category branches; a non-zero entry that
                // belongs to none of the four categories adds nothing.
                if (eintrag.OverTimeMinutes != 0)
                {
                    // A value formats the total at once; null writes the placeholder {0} to {3}
                    // instead, for String.Format in the Day*Detail paths.
                    if (isIndustrieZeit.HasValue)
                    {

                        if (eintrag.Type.IsZeAbsenceDays)
                        {
                            if (abgefeiertHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }

                                rueckgabe.Append(eintrag.DisplayText + " (" + TimeSpanUtil.getTimespanFormatted(TotalAbgefeiert, isIndustrieZeit.Value) + ")");
                                abgefeiertHinzu = true;
                                addedSomething = true;
                            }
                        }
                        else if (eintrag.Type.IstAusZahlung)
                        {
                            if (ausgezahltHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }
                                rueckgabe.Append(eintrag.DisplayText + " (" + TimeSpanUtil.getTimespanFormatted(TotalAusgezahlt, isIndustrieZeit.Value) + ")");
                                ausgezahltHinzu = true;
                                addedSomething = true;
                            }
                        }
                        else if (eintrag.Type.IstGutSchrift)
                        {
                            if (gutschriftHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }
                                rueckgabe.Append(eintrag.DisplayText + " (" + TimeSpanUtil.getTimespanFormatted(TotalGutschrift, isIndustrieZeit.Value) + ")");
                                gutschriftHinzu = true;
                                addedSomething = true;
                            }
                        }
                        else if (eintrag.Type.IstReduzierung)
                        {
                            if (reduzierungHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }
                                rueckgabe.Append(eintrag.DisplayText + " (" + TimeSpanUtil.getTimespanFormatted(TotalReduzierung, isIndustrieZeit.Value) + ")");
                                reduzierungHinzu = true;
                                addedSomething = true;
                            }
                        }
                    }
                    else
                    {
                        if (eintrag.Type.IsZeAbsenceDays)
                        {
                            if (abgefeiertHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }

                                rueckgabe.Append(eintrag.DisplayText + " ({0})");
                                abgefeiertHinzu = true;
                                addedSomething = true;
                            }
                        }
                        else if (eintrag.Type.IstAusZahlung)
                        {
                            if (ausgezahltHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }
                                rueckgabe.Append(eintrag.DisplayText + " ({1})");
                                ausgezahltHinzu = true;
                                addedSomething = true;
                            }
                        }
                        else if (eintrag.Type.IstGutSchrift)
                        {
                            if (gutschriftHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }
                                rueckgabe.Append(eintrag.DisplayText + " ({2})");
                                gutschriftHinzu = true;
                                addedSomething = true;
                            }
                        }
                        else if (eintrag.Type.IstReduzierung)
                        {
                            if (reduzierungHinzu == false)
                            {
                                if (addedSomething)
                                {
                                    rueckgabe.Append(Environment.NewLine);
                                }
                                rueckgabe.Append(eintrag.DisplayText + " ({3})");
                                reduzierungHinzu = true;
                                addedSomething = true;
                            }
                        }
                    }
                }
                else
                {
                    // Entries without overtime minutes are listed by DisplayText alone, unless
                    // they carry one of the five type flags. These lines are not de-duplicated, so
                    // each such entry adds its own line.
                    if (eintrag.Type.IsZeAbsenceDays == false && eintrag.Type.IstAusZahlung == false && eintrag.Type.IstGutSchrift == false && eintrag.Type.IstReduzierung == false && eintrag.Type.IstZuschlageEntry == false)
                    {

                        if (addedSomething)
                        {
                            rueckgabe.Append(Environment.NewLine);
                        }
                        rueckgabe.Append(eintrag.DisplayText);
                        addedSomething = true;
                    }
                }
            }

            var text = rueckgabe.ToString();

            // Upper-cases only the first character, using the current culture; the length check
            // keeps Substring from throwing on an empty result.
            if (text.Length > 0)
            {
                text = text.Substring(0, 1).ToUpper() + text.Substring(1);
            }

            return text;
        }

        #region Felder

        /// <summary>
        /// Starts empty so callers can add to it without a null check; no member here reads it.
        /// </summary>
        public List<Zeitbuchung> zeitbuchungen = new List<Zeitbuchung>();

        /// <summary>
        /// Target time for the week; only WochenDiff uses it.
        /// </summary>
        public TimeSpan WochenSoll;

        /// <summary>
        /// Like WochenSoll set on the week's last day: the time worked in the week up to that day.
        /// </summary>
        public TimeSpan Wochensumme;

        /// <summary>
        /// Actual minus target: 38 hours worked against 40 planned gives minus 2 hours.
        /// </summary>
        public TimeSpan WochenDiff
        {
            get { return Wochensumme - WochenSoll; }
        }

        private TimeSpan _reineTagesarbeitszeit;
        private TimeSpan _tagesarbeitszeit;

        public string dayHinweis;

        /// <summary>
        /// Date used by every entry lookup, by the week number and by the week-end check; it is a
        /// plain field with no validation.
        /// </summary>
        public DateTime tagesdatum;

        public bool keineArbeitszeitGeplant;

        private TimeSpan _sollTagesarbeitszeit;

        /// <summary>
        /// Rounds to whole seconds on read, while the stored value keeps its ticks. Math.Round
        /// rounds halves to even, so 2.5 seconds becomes 2 and 3.5 seconds becomes 4.
        /// </summary>
        public TimeSpan SollTagesarbeitszeit
        {
            get { return TimeSpan.FromSeconds(Math.Round(_sollTagesarbeitszeit.TotalSeconds)); }
            set { _sollTagesarbeitszeit = value; }
        }

        /// <summary>
        /// Both operands are rounded to whole seconds, so the difference is as well.
        /// </summary>
        public TimeSpan DiffTagesarbeitszeit
        {
            get { return Tagesarbeitszeit - SollTagesarbeitszeit; }
        }
        /// <summary>
        /// Adds the four day totals, with their stored signs, to the actual-minus-target
        /// difference: 8:30 worked against 8:00, plus a 60-minute Gutschrift and no other totals,
        /// gives 1:30.
        /// </summary>
        public TimeSpan KumTagesDiff
        {
            get {
                return DiffTagesarbeitszeit + TotalGutschrift + TotalAbgefeiert + TotalAusgezahlt + TotalReduzierung;
            }
        }

        private TimeSpan _reinePausenzeit;

        /// <summary>
        /// Backs Pausendauer.
        /// </summary>
        private TimeSpan _abwesenheitszeit;

        
        private TimeSpan _ruestzeit;

        public TimeSpan Ruestzeit
        {
            get { return _ruestzeit; }
            set { _ruestzeit = value; }
        }

        /// <summary>
        /// Null stays distinct from a zero duration.
        /// </summary>
        private TimeSpan? _dauerAutomatischerPausenabzug;


        public TimeSpan? DauerAutomatischerPausenabzug
        {
            get { return _dauerAutomatischerPausenabzug; }
            set { _dauerAutomatischerPausenabzug = value; }
        }

        public TimeSpan Pausendauer
        {
            get { return _abwesenheitszeit; }
            set { _abwesenheitszeit = value; }
        }


        /// <summary>
        /// Rounded to whole seconds on read, like SollTagesarbeitszeit; this rounded value is what
        /// DiffTagesarbeitszeit uses.
        /// </summary>
        public TimeSpan Tagesarbeitszeit
        {
            get { return TimeSpan.FromSeconds(Math.Round(_tagesarbeitszeit.TotalSeconds)); }
            set { _tagesarbeitszeit = value; }
        }

        /// <summary>
        /// Unlike Tagesarbeitszeit, this value is returned without rounding.
        /// </summary>
        public TimeSpan ReineTagesarbeitszeit
        {
            get { return _reineTagesarbeitszeit; }
            set { _reineTagesarbeitszeit = value; }
        }
        public TimeSpan ReinePausenzeit
        {
            get { return _reinePausenzeit; }
            set { _reinePausenzeit = value; }
        }


        #endregion
    }
}
