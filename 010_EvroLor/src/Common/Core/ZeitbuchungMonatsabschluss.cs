/*
 * Describes one day row of a monthly time-booking summary: the booked span and its type, target
 * and actual hours, absence and presence details, holiday name and overtime totals. Dauer and
 * Tagessaldo are computed from other properties on each read.
 */
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using System;

namespace Evrolor.Common.Core
{
    public class ZeitbuchungMonatsabschluss 
    {
        public ZeitbuchungMonatsabschluss() { }
        public int KW { get; set; }
        public DateTime Tag { get; set; }
        public DateTimeOffset? Von { get; set; }
        public DateTimeOffset? Bis { get; set; }
        /// <summary>
        /// Null unless both Von and Bis are set; otherwise it is Bis minus Von. For example, 08:00
        /// to 16:30 gives 8:30, and a Bis earlier than Von gives a negative span.
        /// </summary>
        public TimeSpan? Dauer { get {
                return Von.HasValue && Bis.HasValue ? Bis.Value - Von.Value : (TimeSpan?)null; } }
        public TimeSpan? AutoPause { get; set; }
        public int Zeittyp { get; set; }
        public string Zeittyptext{ get; set; }
        public string Hinweis { get; set; }
        public TimeSpan Tagessoll { get; set; }
        public TimeSpan Tagesist { get; set; }
        /// <summary>
        /// Negative when the day falls short: Tagesist 7:00 against Tagessoll 8:00 gives -1:00.
        /// </summary>
        public TimeSpan Tagessaldo
        {
            get
            {
                return Tagesist - Tagessoll;
            }
        }
        public bool KeineAZ { get; set; }  // true - Zeile soll leer angezeigt werden: nur Tag, noch kein Bearbeiter
                                           //   FALLS bearbeitet !
        public bool Anwesenheit { get; set; }
        public string AnwesenheitDetail { get; set; }
        public bool Abwesenheit { get; set; }

        /// <summary>Sick day, vacation day, and the summed standby rates of the day's approved standby entries.</summary>
        public bool IsSickDay { get; set; }
        public bool IsVacationDay { get; set; }
        public decimal StandByDaySum { get; set; }
        public string AbwesenheitDetail { get; set; }
        public string feiertagName { get; set; }
        public bool IsKorrektur { get; set; }
        /// <summary>
        /// The four overtime totals are plain stored values that no other member of this class
        /// reads or derives.
        /// </summary>
        public TimeSpan TotalAbgefeiert { get; set; }
        public TimeSpan TotalAusgezahlt { get; set; }
        public TimeSpan TotalGutschrift { get; set; }
        public TimeSpan TotalReduzierung { get; set; }
    }
}
