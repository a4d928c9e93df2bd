using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>
    /// Day of the week as stored in weekDayID: 1 Monday to 7 Sunday; 0 stands for all days.
    /// </summary>
    public enum WorkWeekDay
    {
        Montag = 1,
        Dienstag = 2,
        Mittwoch = 3,
        Donnerstag = 4,
        Freitag = 5,
        Samstag = 6,
        Sonntag = 7
    }

    public static class WorkDayExtensions
    {
        /// <summary>
        /// The short English names of the week days (WorkWeekDay.Mo ... Su): the same days, kept
        /// out of the enum so that its values list each day once.
        /// </summary>
        extension(WorkWeekDay)
        {
            public static WorkWeekDay Mo => WorkWeekDay.Montag;
            public static WorkWeekDay Tu => WorkWeekDay.Dienstag;
            public static WorkWeekDay We => WorkWeekDay.Mittwoch;
            public static WorkWeekDay Th => WorkWeekDay.Donnerstag;
            public static WorkWeekDay Fr => WorkWeekDay.Freitag;
            public static WorkWeekDay Sa => WorkWeekDay.Samstag;
            public static WorkWeekDay Su => WorkWeekDay.Sonntag;
        }

        /// <summary>The work day is a row of the user (same ID).</summary>
        public static bool BelongsTo(this User user, WorkDay day)
        {
            return day.UserId == user.ID;
        }
    }

    /// <summary>Work time of one week day (of a user or a unit), in minutes.</summary>
    [Serializable]
    public class WorkDay
    {
        public WorkDay()
        {
        }

        public WorkDay(WorkWeekDay weekDay, int workTime)
        {
            WeekDay = weekDay;
            WorkTime = workTime;
        }

        public WorkWeekDay WeekDay { get; set; }

        /// <summary>Minutes of work on the day; 0 is a day without work.</summary>
        public int WorkTime { get; set; }

        /// <summary>Percent of a leave day charged on this day (abzugProzent, 100 when null).</summary>
        public int AbzugProzent { get; set; } = 100;

        public ulong UserId { get; set; }

        /// <summary>The week day as DayOfWeek; null for a row that stands for all days.</summary>
        public DayOfWeek? AsDayOfWeekUnlessALL
        {
            get
            {
                int day = (int)WeekDay;
                if (day < 1 || day > 7)
                    return null;
                return day == 7 ? DayOfWeek.Sunday : (DayOfWeek)day;
            }
        }
    }

    [Serializable]
    public class WorkDayList : List<WorkDay>
    {
        /// <summary>The days of the week with work time above 0.</summary>
        public List<DayOfWeek> WeekDays
        {
            get
            {
                return this.Where(d => d.WorkTime > 0 && d.AsDayOfWeekUnlessALL.HasValue)
                    .Select(d => d.AsDayOfWeekUnlessALL.Value).Distinct().ToList();
            }
        }
    }

    /// <summary>A day of the historical work time table: whether it was a work day.</summary>
    [Serializable]
    public class WorkDayShadow
    {
        public DateTime DayDate { get; set; }
        public bool IsWorkDay { get; set; }
    }

    /// <summary>Part leave deduction of a user on a week day (a row of the part deduction table).</summary>
    [Serializable]
    public class UrlaubsTeilAbzug
    {
        public ulong Id { get; set; }
        public ulong UserId { get; set; }
        public WorkWeekDay WeekDay { get; set; }
        public bool IsWorkingDay { get; set; }

        /// <summary>Percent of a leave day charged (100 when null).</summary>
        public decimal AbzugProzent { get; set; } = 100m;
    }

    [Serializable]
    public class UrlaubsTeilAbzugList : List<UrlaubsTeilAbzug>
    {
    }
}
