/*
 * Keeps only the completed calendar entries (IsCompleted true) and answers two kinds of questions
 * about them. Per-day queries find the entries that cover a date, split them into absence and
 * presence entries, and decide whether the day counts as present or absent. Sum properties add up
 * OverTimeMinutes for the entries whose type carries a given flag and return a TimeSpan. When the
 * month constructor has set monat, those sums count only entries that start within that month. The
 * list is fixed at construction, and every query builds a new list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.Utils;

namespace Evrolor.Common.Core
{
    public class CalendarEntrysTagesDaten
    {
        /// <summary>
        /// Built once in a constructor from new FindAll results, so the caller's list is never
        /// changed by this class.
        /// </summary>
        private List<CalendarEntry> calendarEntrys;
        /// <summary>
        /// Null unless the month constructor ran. The private filter methods test it to choose
        /// between a month-limited list and all entries.
        /// </summary>
        private DateTime? monat;

        public CalendarEntrysTagesDaten(List<CalendarEntry> entries, UInt64 ohneCalendarEntryId, bool ohneGleichZeit)
        {
            // The filters run in sequence, each on the previous result. An ohneCalendarEntryId of
            // 0 skips the ID filter, so 0 means that no entry is excluded.
            this.calendarEntrys = entries.FindAll(c => c.IsCompleted == true);
            if (ohneCalendarEntryId > 0)
                this.calendarEntrys = calendarEntrys.FindAll(c => c.ID != ohneCalendarEntryId);

            if (ohneGleichZeit)
                this.calendarEntrys = calendarEntrys.FindAll(c => c.Type.IsZeAbsenceDays != true);

        }


        /// <summary>
        /// As above, keeping the entries of types that count as ZeAbsenceDays.
        /// </summary>
        public CalendarEntrysTagesDaten(List<CalendarEntry> entries, UInt64 ohneCalendarEntryId)
            : this(entries, ohneCalendarEntryId, false)
        {
        }


        /// <summary>
        /// Unlike the other constructors, this one turns on the month limit for every sum property.
        /// </summary>
        public CalendarEntrysTagesDaten(DateTime monat, List<CalendarEntry> entries)
        {
            this.monat = monat;
            this.calendarEntrys = entries.FindAll(c => c.IsCompleted == true);
        }

        public CalendarEntrysTagesDaten(List<CalendarEntry> entries)
        {
            this.calendarEntrys = entries.FindAll(c => c.IsCompleted == true);
        }

        /// <summary>
        /// Keeps every entry whose date span, with time of day dropped, contains referenzTagAnfang.
        /// Example: an entry from the 3rd to the 5th is returned for the 4th at midnight. If the
        /// argument carries a time of day, such as 10:00 on the 5th, an entry ending on the 5th is
        /// left out, because its EntryEnd.Date is midnight and so falls before 10:00.
        /// </summary>
        public List<CalendarEntry> GetForEinTag(DateTime referenzTagAnfang)
        {
            return calendarEntrys.FindAll(e => e.EntryStart.Date <= referenzTagAnfang && e.EntryEnd.Date >= referenzTagAnfang).ToList();
        }
        /// <summary>
        /// AbwEintraege and AnwEintraege split the result of GetForEinTag by Type.IsAbsence being
        /// true or false.
        /// </summary>
        public List<CalendarEntry> AbwEintraege(DateTime referenzTagAnfang)
        {
            return GetForEinTag(referenzTagAnfang).Where(ce => ce.Type.IsAbsence == true).ToList();
        }
        public List<CalendarEntry> AnwEintraege(DateTime referenzTagAnfang)
        {
            return GetForEinTag(referenzTagAnfang).Where(ce => ce.Type.IsAbsence == false).ToList();
        }

        /// <summary>
        /// A day counts as present if some presence entry covers the whole day, or if MORNING and
        /// AFTERNOON entries both exist. Example: a MORNING entry alone gives false, while MORNING
        /// plus AFTERNOON gives true. A day with no presence entries also gives false.
        /// </summary>
        public bool IsAnwesenheit(DateTime referenzTagAnfang)
        {
            var anwEintraege = AnwEintraege(referenzTagAnfang);
            if (anwEintraege.Count > 0)
            {
                if (anwEintraege.Any(ae => ae.EntryDayTime.ID == "ALL_DAY"))
                    return true;
                else if (anwEintraege.Any(ae => ae.EntryDayTime.ID == "MORNING"))
                {
                    if (anwEintraege.Any(ae => ae.EntryDayTime.ID == "AFTERNOON"))
                        return true;

                }
            }
            return false;

        }

        /// <summary>
        /// Any absence entry makes the day absent. The exception is an entry of class
        /// ABSENCE_MIT_SOLLZEIT whose type has a SollZeit set, which makes the result false even
        /// when other absence entries cover the same day.
        /// </summary>
        public bool IsAbwesenheit(DateTime referenzTagAnfang)
        {
            var abwEintraege = AbwEintraege(referenzTagAnfang);
            if (abwEintraege.Count > 0)
            {
                if (abwEintraege.Any(ae => ae.Type.CalClass == "ABSENCE_MIT_SOLLZEIT" && ae.Type.SollZeit != null))
                    return false;

                return true;
            }
            return false;

        }

        /// <summary>
        /// The new instance holds only this day's entries. Its monat is unset, so its sums cover
        /// the whole day without a month limit.
        /// </summary>
        public CalendarEntrysTagesDaten GetEinTag(DateTime referenzTagAnfang)
        {
            return new CalendarEntrysTagesDaten(GetForEinTag(referenzTagAnfang));
        }

        /// <summary>
        /// With monat set, the four private filters above Zuschlag compare full DateTime values, so
        /// monat's time of day counts. The four Zuschlag filters compare the .Date parts instead.
        /// </summary>
        private List<CalendarEntry> GenommenEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IsZeAbsenceDays == true && ce.EntryStart <= monat.Value.GetLastDayOfMonth() && ce.EntryStart >= monat).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IsZeAbsenceDays == true).ToList();
        }

        private List<CalendarEntry> AusgezahltEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IstAusZahlung == true && ce.EntryStart <= monat.Value.GetLastDayOfMonth() && ce.EntryStart >= monat).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IstAusZahlung == true).ToList();
        }

        private List<CalendarEntry> GutschriftEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IstGutSchrift == true && ce.EntryStart <= monat.Value.GetLastDayOfMonth() && ce.EntryStart >= monat).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IstGutSchrift == true).ToList();
        }

        private List<CalendarEntry> ReduzierungEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IstReduzierung == true && ce.EntryStart <= monat.Value.GetLastDayOfMonth() && ce.EntryStart >= monat).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IstReduzierung == true).ToList();
        }


        private List<CalendarEntry> AusZuschlageTaxEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxConvert == true && ce.EntryStart.Date <= monat.Value.Date.GetLastDayOfMonth() && ce.EntryStart.Date >= monat.Value.Date).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxConvert == true).ToList();
        }

        private List<CalendarEntry> AusZuschlageTaxFreeEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxFreeConvert == true && ce.EntryStart.Date <= monat.Value.Date.GetLastDayOfMonth() && ce.EntryStart.Date >= monat.Value.Date).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxFreeConvert == true).ToList();
        }

        private List<CalendarEntry> ZuschlageZahlungTaxEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxAuszahlung == true && ce.EntryStart.Date <= monat.Value.Date.GetLastDayOfMonth() && ce.EntryStart.Date >= monat.Value.Date).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxAuszahlung == true).ToList();
        }

        private List<CalendarEntry> ZuschlageZahlungTaxFreeEintraege()
        {
            if (monat != null)
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxFreeAuszahlung == true && ce.EntryStart.Date <= monat.Value.Date.GetLastDayOfMonth() && ce.EntryStart.Date >= monat.Value.Date).ToList();
            else
                return calendarEntrys.Where(ce => ce.Type.IstZuschlageTaxFreeAuszahlung == true).ToList();
        }


        /// <summary>
        /// Entries with exactly the same EntryStart are counted once, using the first of each
        /// group. Example: two entries starting at the same moment with 240 and 480 minutes add
        /// 240. When the flag is false, only entries that start before today are counted.
        /// </summary>
        public TimeSpan TotalAbgefeiert(bool ZukunftGleichTageImSaldo)
        {
            if (ZukunftGleichTageImSaldo)
                return TimeSpan.FromMinutes(GenommenEintraege().GroupBy(d => d.EntryStart).Select(x => x.First()).Sum(e => e.OverTimeMinutes));
            else
                return TimeSpan.FromMinutes(GenommenEintraege().Where(w => w.EntryStart < DateTime.Now.Date).GroupBy(d => d.EntryStart).Select(x => x.First()).Sum(e => e.OverTimeMinutes));
        }

        public TimeSpan TotalAusgezahlt
        {
            get { return TimeSpan.FromMinutes(AusgezahltEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        public TimeSpan TotalGutschrift
        {
            get { return TimeSpan.FromMinutes(GutschriftEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        public TimeSpan TotalReduzierung
        {
            get { return TimeSpan.FromMinutes(ReduzierungEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        /// <summary>
        /// MonatsAusZuschlagTax and TotalAusZuschlageTax run the same filter and sum, and so do the
        /// two TaxFree properties. Each is month-limited only when monat is set.
        /// </summary>
        public TimeSpan MonatsAusZuschlagTax
        {
            get { return TimeSpan.FromMinutes(AusZuschlageTaxEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        public TimeSpan MonatsAusZuschlagTaxFree
        {
            get { return TimeSpan.FromMinutes(AusZuschlageTaxFreeEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        public TimeSpan MonatsZuschlageZahlungTax
        {
            get { return TimeSpan.FromMinutes(ZuschlageZahlungTaxEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        public TimeSpan MonatsZuschlageZahlungTaxFree
        {
            get { return TimeSpan.FromMinutes(ZuschlageZahlungTaxFreeEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        public TimeSpan TotalAusZuschlageTax
        {
            get { return TimeSpan.FromMinutes(AusZuschlageTaxEintraege().Sum(e => e.OverTimeMinutes)); }
        }

        public TimeSpan TotalAusZuschlageTaxFree
        {
            get { return TimeSpan.FromMinutes(AusZuschlageTaxFreeEintraege().Sum(e => e.OverTimeMinutes)); }
        }
    }
}
