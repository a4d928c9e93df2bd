using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>
    /// A user with what the absence management loads for him: work days, holidays of his region,
    /// entries of the loaded period with the leave account, and his leave settings.
    /// </summary>
    [Serializable]
    public class AbsenceUser : User
    {
        public AbsenceUser()
        {
        }

        public AbsenceUser(ulong id, string surname, string firstname)
            : base(id, surname, firstname)
        {
        }

        public AbsenceUser(ulong id, string surname, string firstname, string middleName, string loginName, string email,
            bool authenticated, AuthorisationList authorisations, OrganisationalUnit orgUnit, int orgUnitLevel)
            : base(id, surname, firstname, middleName, loginName, email, authenticated, authorisations, orgUnit, orgUnitLevel)
        {
        }

        /// <summary>Entries of the loaded period with the leave account of its year.</summary>
        public CalendarEntryList ActualCalendarEntries { get; set; } = new CalendarEntryList();

        /// <summary>Holidays of the user's region (his holiday list and the lists above it).</summary>
        public CalendarDateList ActualRegionHolidays { get; set; } = new CalendarDateList();

        public WorkDayList WorkDays { get; set; } = new WorkDayList();

        public decimal DefaultAnnualLeave { get; set; }
        public DateTime? DefaultVacationExpiryDate { get; set; }
        public Datelist DefaultHolidayDateList { get; set; }

        /// <summary>Entries of this user follow his own approval settings per type.</summary>
        public bool UserDefinedApproval { get; set; }

        /// <summary>Number of approvals an entry of this user needs (1 when not set).</summary>
        public int EntryApprovalCount { get; set; } = 1;

        public bool IstUrlaubsTeilAbzugAktiv { get; set; }
        public bool IstHistorischeArbeitszeitAktiv { get; set; }
        public bool IstMaxArbeitsZeitAktiv { get; set; }

        /// <summary>The user's ID under the name time tracking uses for it.</summary>
        public ulong AbsId
        {
            get { return ID; }
        }

        /// <summary>
        /// The user's historical work time definitions (a list of Evrolor.Common.ArbeitszeitDefinition
        /// as the absence manager loads it; typed as a plain list because that type's assembly is
        /// built after this one).
        /// </summary>
        public System.Collections.IList HistDefinition { get; set; }

        /// <summary>Colleagues who may not be absent at the same time.</summary>
        public List<AbsenceUser> ExclusionUsers { get; set; } = new List<AbsenceUser>();

        /// <summary>
        /// A leader who decides on entries; a leader assigned for priority information only
        /// (ONLY_PRIORITY) does not.
        /// </summary>
        public bool IsApprover
        {
            get { return UserType != UnitUserType.OnlyPriorityInfo; }
        }

        /// <summary>The user works on this day of the week (work time above 0).</summary>
        public bool IsWorkDay(DayOfWeek day)
        {
            return WorkTimeOnDay(day) > 0;
        }

        /// <summary>Minutes of work on this day of the week; 0 without a work day.</summary>
        public int WorkTimeOnDay(DayOfWeek day)
        {
            if (WorkDays == null)
                return 0;
            var workDay = WorkDays.LastOrDefault(d => d.AsDayOfWeekUnlessALL == day);
            return workDay != null ? workDay.WorkTime : 0;
        }
    }

    /// <summary>Two users are equal when their IDs are.</summary>
    public class AbsenceUserByIDComparer : IEqualityComparer<AbsenceUser>
    {
        public bool Equals(AbsenceUser x, AbsenceUser y)
        {
            if (ReferenceEquals(x, y))
                return true;
            if (x == null || y == null)
                return false;
            return x.ID == y.ID;
        }

        public int GetHashCode(AbsenceUser obj)
        {
            return obj == null ? 0 : obj.ID.GetHashCode();
        }
    }

    /// <summary>A user and the unit he is assigned to, with his level there.</summary>
    [Serializable]
    public class UserLevelAssignment
    {
        public UserLevelAssignment()
        {
        }

        public UserLevelAssignment(User assignmentUser, OrganisationalUnit orgUnit)
        {
            AssignmentUser = assignmentUser;
            OrgUnit = orgUnit;
        }

        public User AssignmentUser { get; set; }
        public OrganisationalUnit OrgUnit { get; set; }

        /// <summary>Same as AssignmentUser.</summary>
        public User User
        {
            get { return AssignmentUser; }
        }
    }
}
