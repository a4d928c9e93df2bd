using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>
    /// One status change of an entry: ChangeID is the new status (APPLICATION, APPROVAL ...),
    /// Label its text, ChangerUser who made it.
    /// </summary>
    [Serializable]
    public class CalendarEntryChange
    {
        public CalendarEntryChange()
        {
        }

        public CalendarEntryChange(string changeID)
        {
            ChangeID = changeID;
        }

        public CalendarEntryChange(string changeID, string label, DateTime changeDate, User changerUser)
        {
            ChangeID = changeID;
            Label = label;
            ChangeDate = changeDate;
            ChangerUser = changerUser;
        }

        public string ChangeID { get; set; }
        public string Label { get; set; }
        public DateTime ChangeDate { get; set; }
        public User ChangerUser { get; set; }

        /// <summary>
        /// An entry in this status waits for a decision (APPLICATION, PARTIALAPPROVAL,
        /// DEPUTYAPPROVAL, CANCELAPPLICATION): colliding with it gives a warning.
        /// </summary>
        public bool isKAction2Warning
        {
            get
            {
                return ChangeID == "APPLICATION" || ChangeID == "PARTIALAPPROVAL" || ChangeID == "DEPUTYAPPROVAL" ||
                       ChangeID == "CANCELAPPLICATION";
            }
        }

        /// <summary>An entry in this status is approved (APPROVAL): colliding with it is an error.</summary>
        public bool isKAction2Error
        {
            get { return ChangeID == "APPROVAL"; }
        }

        public override string ToString()
        {
            return ChangeID;
        }
    }

    /// <summary>Changes of an entry, oldest first.</summary>
    [Serializable]
    public class CalendarEntryChangeList : List<CalendarEntryChange>
    {
    }

    /// <summary>Day part of an entry: ALL_DAY, MORNING or AFTERNOON, with its display name.</summary>
    [Serializable]
    public class CalendarEntryDayTime
    {
        public CalendarEntryDayTime()
        {
        }

        public CalendarEntryDayTime(string id, string name)
        {
            ID = id;
            Name = name;
        }

        public string ID { get; set; }
        public string Name { get; set; }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>One calculated day of an entry and the share of it the entry takes (1, 0.5, 0).</summary>
    [Serializable]
    public class CalendarEntryDay
    {
        public CalendarEntryDay()
        {
        }

        public CalendarEntryDay(DateTime dayDate, decimal dayMultiplier)
        {
            DayDate = dayDate;
            DayMultiplier = dayMultiplier;
        }

        public DateTime DayDate { get; set; }
        public decimal DayMultiplier { get; set; }

        /// <summary>The day was calculated from a shift plan.</summary>
        public bool SchichtBetrieb { get; set; }
    }

    /// <summary>A series of entries created together.</summary>
    [Serializable]
    public class CalendarEntrySerial
    {
        public ulong ID { get; set; }
        public DateTime CreationDate { get; set; }
    }

    /// <summary>A clash of a new entry with an existing one and how serious it is.</summary>
    [Serializable]
    public class CalendarEntryCollision
    {
        public EntryCreationWarningLevel CollisionLevel { get; set; }

        /// <summary>The existing entry may be shortened to make room.</summary>
        public bool Adjustable { get; set; }
    }

    /// <summary>
    /// Entries of a user; besides the entries it carries the leave account of the year they
    /// were loaded for.
    /// </summary>
    [Serializable]
    public class CalendarEntryList : List<CalendarEntry>
    {
        /// <summary>Annual leave of the year in days.</summary>
        public decimal SpareLeaveInDays { get; set; }

        /// <summary>Leave carried over from the previous year in days.</summary>
        public decimal LeaveOfPrevYearInDays { get; set; }

        /// <summary>Leave paid out instead of taken, in days.</summary>
        public decimal LeavePaidInDays { get; set; }

        /// <summary>Leave of the previous year that was paid out, in days.</summary>
        public decimal LeavePaidOfPrevYear { get; set; }

        /// <summary>Carried-over leave that expired unused, in days.</summary>
        public decimal ExpiredLeaveInDays { get; set; }

        public decimal ExtraLeaveInDays { get; set; }
        public string ExtraLeaveComment { get; set; }

        /// <summary>Date the carried-over leave expires; null when it does not.</summary>
        public DateTime? LeaveExpiration { get; set; }

        public int TotalOvertimeMinutes
        {
            get { return this.Where(e => !e.IsDeleted).Sum(e => e.OverTimeMinutes); }
        }

        public decimal TotalOvertimeInHours
        {
            get { return TotalOvertimeMinutes / 60m; }
        }

        /// <summary>
        /// Annual and extra leave minus the leave-subtracting entries (LEAVESUB_ABSENCE) that are
        /// approved, and with includeApplications also those still waiting for a decision.
        /// </summary>
        public decimal GetRemainingLeaveInDays(bool includeApplications)
        {
            return SpareLeaveInDays + ExtraLeaveInDays - UsedLeave(DateTime.MaxValue, includeApplications);
        }

        /// <summary>
        /// Leave left on the day before the given date: annual, extra and carried-over leave
        /// minus paid-out leave and the leave-subtracting entries up to then.
        /// </summary>
        public decimal LeaveRemainingTill(DateTime date, bool includeApplications)
        {
            return SpareLeaveInDays + ExtraLeaveInDays + LeaveOfPrevYearInDays - LeavePaidInDays
                   - UsedLeave(date.AddDays(-1), includeApplications);
        }

        private decimal UsedLeave(DateTime upTo, bool includeApplications)
        {
            return this.Where(e => e.Type != null && e.Type.CalClass == "LEAVESUB_ABSENCE" && !e.IsDeleted &&
                                   (e.IsCompleted || (includeApplications && e.IsPending)))
                .Sum(e => e.GetChargeValueInTimeRange(DateTime.MinValue, upTo, DateTime.MinValue));
        }
    }
}
