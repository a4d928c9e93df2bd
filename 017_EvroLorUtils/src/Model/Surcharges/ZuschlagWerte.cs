using System;
using System.Collections.Generic;
using System.Linq;

namespace EvroLor.Utils
{
    /// <summary>
    /// A surcharge earned: time of a kind (Comb) on a day or for the month, already weighted
    /// with the surcharge percent (2 hours at 25 % give 30 minutes).
    /// </summary>
    [Serializable]
    public class ZuschlagProTag
    {
        public ZuschlagProTag(ZuschlagComb comb, ZuschlagPeriod period, DateTime date, TimeSpan value, bool isTaxFree)
        {
            Comb = comb;
            Period = period;
            Date = date;
            Value = value;
            IsTaxFree = isTaxFree;
        }

        public ZuschlagComb Comb { get; set; }
        public ZuschlagPeriod Period { get; set; }
        public DateTime Date { get; set; }
        public TimeSpan Value { get; set; }
        public bool IsTaxFree { get; set; }

        /// <summary>Place of the kind in lists and reports (the order of ZuschlagComb).</summary>
        public int Position
        {
            get { return (int)Comb; }
        }
    }

    /// <summary>
    /// The surcharges of an employee in a month: the weighted values per day and per month, the
    /// taxed and tax-free balances carried over from the previous month and the overall balances.
    /// </summary>
    [Serializable]
    public class ZuschlagWerte
    {
        private readonly List<ZuschlagProTag> _values = new List<ZuschlagProTag>();
        private readonly int _year;
        private readonly int _month;

        /// <summary>The values of the employee's month; the ID only names whose values they are.</summary>
        public ZuschlagWerte(ulong mitarbeiterId, int year, int month)
        {
            _year = year;
            _month = month;
        }

        /// <summary>Starts with stored values (e.g. those of a closed month).</summary>
        public ZuschlagWerte(List<ZuschlagProTag> values, ulong mitarbeiterId, int year, int month)
            : this(mitarbeiterId, year, month)
        {
            if (values != null)
                _values.AddRange(values);
        }

        public TimeSpan VorMonatTax { get; set; }
        public TimeSpan VorMonatTaxFree { get; set; }
        public TimeSpan ZuschlageTaxGesamtSaldo { get; set; }
        public TimeSpan ZuschlageTaxFreeGesamtSaldo { get; set; }

        /// <summary>Adds duration weighted with percent to the day's value of the kind.</summary>
        public void AddTagValue(ZuschlagComb comb, DateTime date, TimeSpan duration, double percent, bool isTaxFree)
        {
            Add(comb, ZuschlagPeriod.Tag, date.Date, Weighted(duration, percent), isTaxFree);
        }

        /// <summary>Takes duration weighted with percent off the day's value of the kind (pauses).</summary>
        public void RemoveValue(ZuschlagComb comb, DateTime date, TimeSpan duration, double percent)
        {
            var existing = _values.FirstOrDefault(v => v.Comb == comb && v.Period == ZuschlagPeriod.Tag && v.Date == date.Date);
            Add(comb, ZuschlagPeriod.Tag, date.Date, -Weighted(duration, percent), existing != null && existing.IsTaxFree);
        }

        /// <summary>Adds duration weighted with percent as a value of the whole month, booked on date.</summary>
        public void AddMonatValue(ZuschlagComb comb, DateTime date, TimeSpan duration, double percent, bool isTaxFree)
        {
            Add(comb, ZuschlagPeriod.Monat, date.Date, Weighted(duration, percent), isTaxFree);
        }

        /// <summary>Adds a month value of the kind as entered (not weighted).</summary>
        public void AddValue(ZuschlagComb comb, TimeSpan value)
        {
            Add(comb, ZuschlagPeriod.Monat, FirstOfMonth(), value, false);
        }

        /// <summary>
        /// Sets the month total of each kind in changes to the value given there; the difference
        /// is booked as a month value, the day values stay.
        /// </summary>
        public void ValueMonatChange(List<ZuschlagProTag> changes)
        {
            if (changes == null)
                return;
            foreach (var group in changes.GroupBy(c => c.Comb))
            {
                var wanted = new TimeSpan(group.Sum(c => c.Value.Ticks));
                var current = new TimeSpan(_values.Where(v => v.Comb == group.Key).Sum(v => v.Value.Ticks));
                var difference = wanted - current;
                if (difference != TimeSpan.Zero)
                {
                    var existing = _values.FirstOrDefault(v => v.Comb == group.Key);
                    Add(group.Key, ZuschlagPeriod.Monat, FirstOfMonth(), difference, existing != null && existing.IsTaxFree);
                }
            }
        }

        /// <summary>Total per kind, in the order of ZuschlagComb.</summary>
        public Dictionary<ZuschlagComb, TimeSpan> GetValues()
        {
            return _values.GroupBy(v => v.Comb).OrderBy(g => g.Key)
                .ToDictionary(g => g.Key, g => new TimeSpan(g.Sum(v => v.Value.Ticks)));
        }

        /// <summary>Every stored value, day and month, as a new list.</summary>
        public List<ZuschlagProTag> GetAllValues()
        {
            return new List<ZuschlagProTag>(_values);
        }

        /// <summary>One month value per kind with its total.</summary>
        public List<ZuschlagProTag> GetValuesOfMonat()
        {
            return GetValues()
                .Select(kvp => new ZuschlagProTag(kvp.Key, ZuschlagPeriod.Monat, FirstOfMonth(), kvp.Value, false))
                .ToList();
        }

        /// <summary>Sum of the taxed (taxFree False) or tax-free values of the month.</summary>
        public TimeSpan GetSumOfMonatOfProzent(DateTime month, bool taxFree)
        {
            return Sum(v => InMonth(v, month) && v.IsTaxFree == taxFree);
        }

        /// <summary>Sum of the taxed or tax-free values of one kind in the month.</summary>
        public TimeSpan GetZuschlagCombOfMonatOfProzent(ZuschlagComb comb, DateTime month, bool taxFree)
        {
            return Sum(v => v.Comb == comb && InMonth(v, month) && v.IsTaxFree == taxFree);
        }

        /// <summary>Sum of the day values of the day.</summary>
        public TimeSpan GetSumValueOfTagOfProzent(DateTime day)
        {
            return Sum(v => v.Period == ZuschlagPeriod.Tag && v.Date.Date == day.Date);
        }

        private void Add(ZuschlagComb comb, ZuschlagPeriod period, DateTime date, TimeSpan value, bool isTaxFree)
        {
            var existing = _values.FirstOrDefault(v => v.Comb == comb && v.Period == period && v.Date == date && v.IsTaxFree == isTaxFree);
            if (existing != null)
                existing.Value += value;
            else
                _values.Add(new ZuschlagProTag(comb, period, date, value, isTaxFree));
        }

        private TimeSpan Sum(Func<ZuschlagProTag, bool> filter)
        {
            return new TimeSpan(_values.Where(filter).Sum(v => v.Value.Ticks));
        }

        private DateTime FirstOfMonth()
        {
            return _year > 0 && _month > 0 ? new DateTime(_year, _month, 1) : DateTime.MinValue;
        }

        private static bool InMonth(ZuschlagProTag value, DateTime month)
        {
            return value.Date.Year == month.Year && value.Date.Month == month.Month;
        }

        private static TimeSpan Weighted(TimeSpan duration, double percent)
        {
            return TimeSpan.FromTicks((long)(duration.Ticks * percent / 100.0));
        }
    }
}
