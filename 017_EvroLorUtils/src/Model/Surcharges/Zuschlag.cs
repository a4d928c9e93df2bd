using System;
using System.Collections.Generic;
using System.Linq;

namespace EvroLor.Utils
{
    /// <summary>How surcharges are worked out; stored as its number (1 when the column is null).</summary>
    public enum ZuschlagTyp
    {
        NotActive = 0,
        Professional_nichtAktiv = NotActive,
        Standardzuschlag = 1,
        Schichtzuschlag = 2
    }

    /// <summary>
    /// The kind of time a surcharge is paid for, alone or combined (stored as its number, listed
    /// in this order). The German names are the same values as the English ones; the report
    /// labels "Sa.+Nacht" etc. show that the Son... names stand for Saturday.
    /// </summary>
    public enum ZuschlagComb
    {
        NoZuschlag = 0,

        Nightshift = 1,
        Nacht = Nightshift,

        Saturday = 2,
        Samstag = Saturday,
        SaturdayNightshift = 3,
        SonNacht = SaturdayNightshift,
        SaturdayHoliday = 4,
        SonFeiertag = SaturdayHoliday,
        SaturdayHolidayNightshift = 5,
        SonNachtFeiertag = SaturdayHolidayNightshift,

        Sunday = 6,
        Sonntag = Sunday,
        SundayNightshift = 7,
        SonntagNacht = SundayNightshift,
        SundayHoliday = 8,
        SonntagFeiertag = SundayHoliday,
        SundayHolidayNightshift = 9,
        SonntagNachtFeiertag = SundayHolidayNightshift,

        Holiday = 10,
        Feiertag = Holiday,
        HolidayNightshift = 11,
        FeiertagNacht = HolidayNightshift,

        Ueberstunden = 12
    }

    /// <summary>Whether a surcharge value belongs to a day or to the whole month.</summary>
    public enum ZuschlagPeriod
    {
        Tag = 0,
        Monat = 1
    }

    /// <summary>
    /// One surcharge rule (a row of the surcharge settings), valid from ValidFrom until the next
    /// rule. The surcharges are percent; night work runs from NachtarbeitVon to NachtarbeitBis
    /// (hours of the day; an end not after the start runs past midnight).
    /// </summary>
    [Serializable]
    public class Zuschlag
    {
        private Zuschlag _backup;

        public int id { get; set; }
        public ZuschlagTyp Typ { get; set; } = ZuschlagTyp.Standardzuschlag;
        public DateTime ValidFrom { get; set; }

        public bool SamtagsArbeit { get; set; }
        public bool SonntagsArbeit { get; set; }
        public bool FeiertageArbeit { get; set; }
        public bool Nachtarbeit { get; set; }
        public double? NachtarbeitVon { get; set; }
        public double? NachtarbeitBis { get; set; }

        public double SamtagZuschlag { get; set; }
        public double SonntagZuschlag { get; set; }
        public double FeiertagZuschlag { get; set; }
        public double NachtZuschlag { get; set; }

        public bool SamtagTaxFree { get; set; }
        public bool SonntagTaxFree { get; set; }
        public bool FeiertagTaxFree { get; set; }
        public bool NachtTaxFree { get; set; }

        public bool IsChanged { get; set; }
        public bool IsDeleted { get; set; }

        /// <summary>Keeps a copy of the values as loaded.</summary>
        public void CopyToBackup()
        {
            _backup = (Zuschlag)MemberwiseClone();
            _backup._backup = null;
        }
    }

    /// <summary>
    /// All surcharge rules. The Get... methods answer for a day from the rule in force on it:
    /// the one with the latest ValidFrom not after the day (deleted rules do not count).
    /// </summary>
    [Serializable]
    public class ZuschlagEinstellungen
    {
        public List<Zuschlag> Zuschlagen { get; set; } = new List<Zuschlag>();

        /// <summary>The type of the rule in force; NotActive without a rule.</summary>
        public ZuschlagTyp GetZuschlagTyp(DateTimeOffset date)
        {
            var rule = RuleOn(date);
            return rule != null ? rule.Typ : ZuschlagTyp.NotActive;
        }

        public bool GetSamtagsArbeit(DateTimeOffset date)
        {
            var rule = RuleOn(date);
            return rule != null && rule.SamtagsArbeit;
        }

        public bool GetSonntagsArbeit(DateTimeOffset date)
        {
            var rule = RuleOn(date);
            return rule != null && rule.SonntagsArbeit;
        }

        public bool GetFeiertageArbeit(DateTimeOffset date)
        {
            var rule = RuleOn(date);
            return rule != null && rule.FeiertageArbeit;
        }

        public bool GetNachtarbeit(DateTimeOffset date)
        {
            var rule = RuleOn(date);
            return rule != null && rule.Nachtarbeit;
        }

        public double? GetNachtarbeitVon(DateTimeOffset date)
        {
            var rule = RuleOn(date);
            return rule != null ? rule.NachtarbeitVon : null;
        }

        public double? GetNachtarbeitBis(DateTimeOffset date)
        {
            var rule = RuleOn(date);
            return rule != null ? rule.NachtarbeitBis : null;
        }

        /// <summary>
        /// Surcharge percent for the kind of time. Night work adds to the day's surcharge; a
        /// holiday on a weekend adds to it only with doubleHolidayOnWeekend, otherwise the higher
        /// one counts. Overtime and no surcharge give 0.
        /// </summary>
        public double GetZuschlagValue(DateTimeOffset date, ZuschlagComb comb, bool doubleHolidayOnWeekend)
        {
            var rule = RuleOn(date);
            if (rule == null)
                return 0;

            double day = 0;
            var parts = Parts(comb);
            if (parts.Contains(ZuschlagComb.Holiday) && (parts.Contains(ZuschlagComb.Saturday) || parts.Contains(ZuschlagComb.Sunday)))
            {
                double weekend = parts.Contains(ZuschlagComb.Saturday) ? rule.SamtagZuschlag : rule.SonntagZuschlag;
                day = doubleHolidayOnWeekend ? weekend + rule.FeiertagZuschlag : Math.Max(weekend, rule.FeiertagZuschlag);
            }
            else if (parts.Contains(ZuschlagComb.Saturday))
            {
                day = rule.SamtagZuschlag;
            }
            else if (parts.Contains(ZuschlagComb.Sunday))
            {
                day = rule.SonntagZuschlag;
            }
            else if (parts.Contains(ZuschlagComb.Holiday))
            {
                day = rule.FeiertagZuschlag;
            }

            return parts.Contains(ZuschlagComb.Nightshift) ? day + rule.NachtZuschlag : day;
        }

        /// <summary>Tax free when every part of the kind of time is marked tax free.</summary>
        public bool IsTaxFree(DateTimeOffset date, ZuschlagComb comb)
        {
            var rule = RuleOn(date);
            var parts = Parts(comb);
            if (rule == null || parts.Count == 0)
                return false;
            return parts.All(p =>
                (p == ZuschlagComb.Saturday && rule.SamtagTaxFree) ||
                (p == ZuschlagComb.Sunday && rule.SonntagTaxFree) ||
                (p == ZuschlagComb.Holiday && rule.FeiertagTaxFree) ||
                (p == ZuschlagComb.Nightshift && rule.NachtTaxFree));
        }

        /// <summary>
        /// The kind of time that pays more when the time is both current and candidate. A holiday
        /// on a weekend is combined (SaturdayHoliday, SundayHoliday) with doubleHolidayOnWeekend;
        /// otherwise the higher surcharge wins, the current kind on a tie.
        /// </summary>
        public ZuschlagComb GetHoherer(DateTimeOffset date, ZuschlagComb current, ZuschlagComb candidate, bool doubleHolidayOnWeekend)
        {
            if (current == ZuschlagComb.NoZuschlag)
                return candidate;
            if (doubleHolidayOnWeekend && candidate == ZuschlagComb.Holiday)
            {
                if (current == ZuschlagComb.Saturday)
                    return ZuschlagComb.SaturdayHoliday;
                if (current == ZuschlagComb.Sunday)
                    return ZuschlagComb.SundayHoliday;
            }
            return GetZuschlagValue(date, candidate, doubleHolidayOnWeekend) > GetZuschlagValue(date, current, doubleHolidayOnWeekend)
                ? candidate
                : current;
        }

        private Zuschlag RuleOn(DateTimeOffset date)
        {
            return Zuschlagen
                .Where(z => !z.IsDeleted && z.ValidFrom.Date <= date.Date)
                .OrderByDescending(z => z.ValidFrom)
                .FirstOrDefault();
        }

        private static List<ZuschlagComb> Parts(ZuschlagComb comb)
        {
            switch (comb)
            {
                case ZuschlagComb.Nightshift:
                    return new List<ZuschlagComb> { ZuschlagComb.Nightshift };
                case ZuschlagComb.Saturday:
                    return new List<ZuschlagComb> { ZuschlagComb.Saturday };
                case ZuschlagComb.SaturdayNightshift:
                    return new List<ZuschlagComb> { ZuschlagComb.Saturday, ZuschlagComb.Nightshift };
                case ZuschlagComb.SaturdayHoliday:
                    return new List<ZuschlagComb> { ZuschlagComb.Saturday, ZuschlagComb.Holiday };
                case ZuschlagComb.SaturdayHolidayNightshift:
                    return new List<ZuschlagComb> { ZuschlagComb.Saturday, ZuschlagComb.Holiday, ZuschlagComb.Nightshift };
                case ZuschlagComb.Sunday:
                    return new List<ZuschlagComb> { ZuschlagComb.Sunday };
                case ZuschlagComb.SundayNightshift:
                    return new List<ZuschlagComb> { ZuschlagComb.Sunday, ZuschlagComb.Nightshift };
                case ZuschlagComb.SundayHoliday:
                    return new List<ZuschlagComb> { ZuschlagComb.Sunday, ZuschlagComb.Holiday };
                case ZuschlagComb.SundayHolidayNightshift:
                    return new List<ZuschlagComb> { ZuschlagComb.Sunday, ZuschlagComb.Holiday, ZuschlagComb.Nightshift };
                case ZuschlagComb.Holiday:
                    return new List<ZuschlagComb> { ZuschlagComb.Holiday };
                case ZuschlagComb.HolidayNightshift:
                    return new List<ZuschlagComb> { ZuschlagComb.Holiday, ZuschlagComb.Nightshift };
                default:
                    return new List<ZuschlagComb>();
            }
        }
    }
}
