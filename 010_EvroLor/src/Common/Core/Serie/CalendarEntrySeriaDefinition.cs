/*
 * Holds the settings of a recurring calendar entry: the pattern kind, its interval counts, the
 * weekdays, the monthly selection and the end rule, plus an optional user id. It only stores
 * values and does no calculation.
 */
using EvroLor.Utils;
using System;
using System.Collections.Generic;

namespace Evrolor.Common.Core.Serie
{
    /// <summary>
    /// Definition eines Serientermins.
    /// </summary>
    public class CalendarEntrySeriaDefinition : CalendarEntrySerial
    {
        #region Init

        public CalendarEntrySeriaDefinition() { }

        #endregion Init

        #region Properties

        public CalendarEntryDayTime CalDayTime { get; set; }

        /// <summary>
        /// Each interval count starts at 1, while MonthDay starts at 0.
        /// </summary>
        public int NumEveryDay { get; set; } = 1;

        public int NumEveryXWeek { get; set; } = 1;

        /// <summary>
        /// Starts as an empty list rather than null, so callers can add weekdays at once.
        /// </summary>
        public List<DayOfWeek> DayList { get; set; } = new List<DayOfWeek>();

        public int NumMonthDay { get; set; } = 1;

        public int MonthDay { get; set; } = 0;

        public int NumMonthX { get; set; } = 1;

        public int NumMonthXByWeekDay { get; set; } = 1;

        public DayOfWeek WeekDaySelect { get; set; } = DayOfWeek.Monday;

        /// <summary>
        /// Each enum property keeps its enum's zero value until it is set.
        /// </summary>
        public SerienMusterEnum SerienMuster { get; set; }

        public EveryDayEnum EveryDay { get; set; }

        public EndDateTypCalculateEnum EndDateTypCalculate { get; set; }

        public OnMonthlyByEnum OnMonthlyBy { get; set; }

        public ulong? Userid { get; set; }

        #endregion Properties
    }
}
