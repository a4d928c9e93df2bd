using System;

namespace EvroLor.Utils
{
    /// <summary>
    /// The overtime surcharge asked of the surcharge rules. A rule (Zuschlag, a row of the
    /// surcharge settings) holds saturday, sunday, holiday and night work only, no overtime
    /// surcharge, so overtime earns none: as GetZuschlagValue gives 0 for overtime.
    /// </summary>
    public static class ZuschlagEinstellungenExtensions
    {
        /// <summary>Whether the rule in force on the date pays a surcharge for overtime.</summary>
        public static bool GetOverTime(this ZuschlagEinstellungen einstellungen, DateTimeOffset date)
        {
            return einstellungen.GetOverTimeZuschlag(date) > 0;
        }

        /// <summary>The overtime surcharge percent of the rule in force on the date.</summary>
        public static double GetOverTimeZuschlag(this ZuschlagEinstellungen einstellungen, DateTimeOffset date)
        {
            return einstellungen.GetZuschlagValue(date, ZuschlagComb.Ueberstunden, false);
        }

        /// <summary>Whether the overtime surcharge of the rule in force on the date is tax free.</summary>
        public static bool IsOverTimeTaxFree(this ZuschlagEinstellungen einstellungen, DateTimeOffset date)
        {
            return einstellungen.IsTaxFree(date, ZuschlagComb.Ueberstunden);
        }
    }
}
