/*
 * Result object describing whether an employee's month can be closed: the blocking reason, month
 * boundaries, reference times, optional entry date and critical day issues.
 */
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using System;
using System.Collections.Generic;

namespace Evrolor.Common.Core.Zeiterfassung
{
    public class MonatAbschliessbarInfo
    {
        public AbschlussVerhinderungsgrund GrundAbschlussverhinderung { get; set; }
        public DateTime Monat { get; set; }
        public Mitarbeiter Mitarbeiter { get; set; }
        public DateTimeOffset RefZeitpunkt { get; set; }
        public DateTimeOffset AktivierungDerZeiterfassung { get; set; }
        public DateTime Vormonat { get; set; }
        public DateTime MonatAnfang { get; set; }
        public DateTime MonatEnde { get; set; }
        public DateTime? Eintrittsdatum { get; set; } = null;
        /// <summary>
        /// Keyed by issue, so it holds at most one day per issue value; it starts empty.
        /// </summary>
        public Dictionary<TimeTableDayIssue, TimeTableDay> KritischeFehler { get; set; } = new Dictionary<TimeTableDayIssue, TimeTableDay>();
    }
}
