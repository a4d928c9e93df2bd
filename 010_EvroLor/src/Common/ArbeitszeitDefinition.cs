using System;
using EvroLor.Utils;

namespace Evrolor.Common
{
    /// <summary>
    /// A working-time rule of a user for one week day, valid from a date (a UserWorkDay row).
    /// WorkTime is in hours; Prozentual is the share of it that counts, in percent (100 by
    /// default); AbzugProzent is the part of a leave day charged on the day.
    /// </summary>
    public class ArbeitszeitDefinition
    {
        public ulong Id { get; set; }
        public ulong userID { get; set; }
        public WorkWeekDay WeekDay { get; set; }
        public DateTime? ValidFrom { get; set; }
        public double WorkTime { get; set; }
        public double Prozentual { get; set; } = 100;
        public int AbzugProzent { get; set; } = 100;
        public bool HistArbeitszeitDef { get; set; }

        /// <summary>
        /// The working time in minutes, e.g. 7.5 hours give 450.
        /// </summary>
        public double Minuten()
        {
            return WorkTime * 60;
        }

        /// <summary>
        /// The working time in minutes that counts: the minutes times Prozentual / 100, e.g.
        /// 8 hours at 50 % give 240.
        /// </summary>
        public decimal BerechnetTimeInMinuten()
        {
            return (decimal)(Minuten() * Prozentual / 100);
        }

        /// <summary>
        /// The week day as stored in weekDayID (Monday 1 to Sunday 7).
        /// </summary>
        public static WorkWeekDay TransformToWorkWeekDay(DayOfWeek dayOfWeek)
        {
            return dayOfWeek == DayOfWeek.Sunday ? WorkWeekDay.Sonntag : (WorkWeekDay)(int)dayOfWeek;
        }
    }
}
