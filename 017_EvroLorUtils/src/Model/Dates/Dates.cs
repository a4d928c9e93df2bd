using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>
    /// Kind of a date list (dateListTypeID); 0 when not set. The three spellings of each kind
    /// are the same value.
    /// </summary>
    public enum DateListType
    {
        Holiday = 1,
        HOLIDAY_LIST = Holiday,
        Feiertagsliste = Holiday,

        Project = 2,
        PROJECT_LIST = Project,

        Vacation = 3,
        VACATION_LIST = Vacation
    }

    /// <summary>
    /// A list of dates: a holiday list of a region (children hold sub-regions, Parent the list
    /// above) or a project/vacation list with its users and leader.
    /// </summary>
    [Serializable]
    public class Datelist
    {
        public Datelist()
        {
        }

        /// <summary>Colours are ARGB values.</summary>
        public Datelist(int dateListID, string dateListName, DateListType? dateListType, Datelist parent,
            CalendarDateList dates, List<User> userList, int foreColor, int backColor, User leader)
        {
            DateListID = dateListID;
            DateListName = dateListName;
            if (dateListType.HasValue)
                DateListType = dateListType.Value;
            Parent = parent;
            if (dates != null)
                Dates = dates;
            if (userList != null)
                UserList = userList;
            ForeColor = foreColor;
            BackColor = backColor;
            Leader = leader;
        }

        public int DateListID { get; set; }
        public string DateListName { get; set; } = string.Empty;
        public DateListType DateListType { get; set; }
        public Datelist Parent { get; set; }
        public DateListCollection Children { get; set; } = new DateListCollection();
        public CalendarDateList Dates { get; set; } = new CalendarDateList();
        public List<User> UserList { get; set; } = new List<User>();
        public User Leader { get; set; }
        public int ForeColor { get; set; }
        public int BackColor { get; set; }

        /// <summary>Region code of a country's holiday list (e.g. DE-BY).</summary>
        public string LaenderRegionCode { get; set; }

        /// <summary>
        /// The list's own dates followed by those of the lists above it: a region inherits the
        /// holidays of its country.
        /// </summary>
        public CalendarDateList GetAllDates()
        {
            var result = new CalendarDateList();
            result.AddRange(Dates);
            var parent = Parent;
            while (parent != null && parent != this)
            {
                result.AddRange(parent.Dates);
                parent = parent.Parent;
            }
            return result;
        }

        public override string ToString()
        {
            return DateListName;
        }
    }

    /// <summary>Top lists of date-list trees.</summary>
    [Serializable]
    public class DateListCollection : List<Datelist>
    {
        /// <summary>Every list of every tree, each before its children.</summary>
        public DateListCollection GetAllDateListsRecursive()
        {
            var result = new DateListCollection();
            foreach (var list in this)
            {
                if (list == null)
                    continue;
                result.Add(list);
                if (list.Children != null)
                    result.AddRange(list.Children.GetAllDateListsRecursive());
            }
            return result;
        }
    }

    [Serializable]
    public class CalendarDateList : List<CalendarDate>
    {
    }
}
