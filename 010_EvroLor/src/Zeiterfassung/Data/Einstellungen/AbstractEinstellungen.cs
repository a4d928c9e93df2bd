using System;

namespace Evrolor.Zeiterfassung.Data.Einstellungen
{
    /// <summary>
    /// The settings every context level (global, department, employee) has. The two switches
    /// decide where a level takes its general and its overtime settings from: null takes them
    /// from the level above, true from the global settings, false uses the level's own values.
    /// Hours are decimal hours (8.5 is 08:30); Ruestzeit is in minutes.
    /// </summary>
    public abstract class AbstractEinstellungen
    {
        public bool? SwitchAlgemeinEinstellungen { get; set; }
        public bool? SwitchUberstundenEinstellungen { get; set; }

        public bool ZeiterfassungAktiv { get; set; }
        public DateTimeOffset? ZeiterfassungAktivSeit { get; set; }

        // General section.
        public int Ruestzeit { get; set; }
        public double? Kernarbeitszeit1Von { get; set; }
        public double? Kernarbeitszeit1Bis { get; set; }
        public double? Kernarbeitszeit2Von { get; set; }
        public double? Kernarbeitszeit2Bis { get; set; }

        // Overtime section.
        public double? UeberstundenMonatMax { get; set; }
        public double UeberstundenVerfall { get; set; }
        public double? UeberstundenkontoMax { get; set; }
        public bool MinusstundenVerrechnen { get; set; }

        /// <summary>
        /// The method of the automatic pause deduction (the value of AutoPauseBV); null when not set.
        /// </summary>
        public int? BerechnungsverfAutomPausenabzug { get; set; }
    }
}
