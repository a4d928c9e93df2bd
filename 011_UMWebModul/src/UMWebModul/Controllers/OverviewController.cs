/*
 * Prepares an overview view of the organisational units, users and holidays visible to the logged
 * user, and moves its displayed date by month or week. The GET action reads the AbsenceManager
 * kept in Session["_mgr"] and builds the unit list, user list, start date and default-region
 * holidays into ViewData and ViewBag. TempData values can override the date and the unit. The POST
 * action turns the posted date fields and the pressed button into a new day, month and year, and
 * refuses targets before the manager's lookback limit. It stores the outcome in TempData and
 * redirects to the GET action, so both actions must use the same TempData keys.
 */
using System;
using System.Web.Mvc;
using EvroLor.AbsenceManagement;
using EvroLor.Utils;
using EvroLor.UserManagement;
using System.Linq;
using System.Collections.Generic;
using Evrolor.Common;

namespace UMWebModul.Controllers
{
    public class OverviewController : EvrolorController
    {

        public ActionResult Index()
        {
            try
            {
                #region @Login Exception

                // A missing manager sends the user to Home, which shows the connection error. A
                // manager whose logged user is not authenticated sends the user to the login page
                // instead.
                if ((AbsenceManager)Session["_mgr"] == null)
                {
                    return RedirectToAction("Index", "Home");
                }
                if (((AbsenceManager)Session["_mgr"]).LoggedUser.Authenticated == false)
                {
                    return RedirectToAction("Login", "Account");
                }

                #endregion

                // The flattened unit tree is sorted by each unit's full path, so child units
                // follow their parents in path order.
                ViewData["OrganisationalUnits"] =
                    ((AbsenceManager)Session["_mgr"]).AuthOrgUnits.FlattenTree().OrderBy(x => x.GetFullOrgUnitPath()).ToList();
                // An empty string, not null, marks that no unit was chosen, so the view finds a
                // value under this key.
                if (TempData["selectedUnit"] == null)
                {
                    TempData["selectedUnit"] = "";
                }
                List<AbsenceUser> userList = new List<AbsenceUser>();

                var orgList = new OrganisationalUnitList();
                ulong loggedUserId = ((AbsenceManager)Session["_mgr"]).LoggedUser.ID;

                // The top-level authorised units plus the descendants returned by GetOrgUnits make
                // up the units whose users are listed. GetOrgUnits leaves out the units passed to
                // it, so both calls are needed.
                orgList.AddRange(((AbsenceManager)Session["_mgr"]).AuthOrgUnits);
                orgList.AddRange(GetOrgUnits(((AbsenceManager)Session["_mgr"]).AuthOrgUnits));
                foreach (AbsenceOrganisationalUnit org in orgList)
                {
                    userList.AddRange(((AbsenceManager)Session["_mgr"]).GetUserListOnlyInOrgUnitWithAlias(org));
                }
                //add logged user if not contained in userList
                if (loggedUserId != 0 && !userList.Any(m => m.ID == loggedUserId))
                    userList.Add(((AbsenceManager)Session["_mgr"]).LoggedUser);

                ViewData["UserList"] = userList.OrderBy(x => x.UserFullName).ToList();
                DateTime now = DateTime.Now;
                // The start date is the Monday of the current calendar week. The week's year is
                // taken from the day three days after the week's first day, so a week straddling
                // New Year is looked up in one consistent year.
                DateTime today = DateTimeUtil.GetMondayDateOfWeek(DateTimeUtil.GetCalendarWeek(now), DateTimeUtil.GetFirstDayOfWeek(now).AddDays(3).Year);

                ViewBag.Day = today.Day;
                ViewBag.Month = today.Month;
                ViewBag.Year = today.Year;

                // Date parts left in TempData by the POST action replace the current week.
                // TempData only survives until it is read, so a later plain reload falls back to
                // the current week.
                if (TempData["Day"] != null)
                {
                    ViewBag.Day = TempData["Day"];
                }
                if (TempData["Year"] != null)
                {
                    ViewBag.Year = TempData["Year"];
                }
                if (TempData["Month"] != null)
                {
                    ViewBag.Month = TempData["Month"];
                }

                DateListCollection dlc = new DateListCollection();

                dlc.AddRange(((AbsenceManager)Session["_mgr"]).GetHolidays(0, false));

                // The default employee region from the global parameters selects which holiday
                // date list is shown. The first list with that ID anywhere in the nested
                // collection wins.
                int defaultRegion = Convert.ToInt32(((AbsenceManager)Session["_mgr"]).GetGlobalParameter("DEFAULT_EMPLOYEE_REGION"));

                Datelist defaultRegionDateList = null;
                foreach (Datelist dl in dlc.GetAllDateListsRecursive())
                {
                    if (dl.DateListID == defaultRegion)
                    {
                        defaultRegionDateList = dl;
                        break;
                    }
                }
                if (defaultRegionDateList != null)
                {
                    // Dates whose VacationSubtractionValue is 1 are left out of the holidays.
                    // Without a matching list, the view gets an empty CalendarDateList.
                    ViewBag.Holidays = defaultRegionDateList.GetAllDates().Where(cd => cd.VacationSubtractionValue != 1);
                }
                else
                {
                    ViewBag.Holidays = new CalendarDateList();
                }
            }
            catch (Exception e)
            {
            }

            return View();
        }

        #region StandardMethods

        /// <summary>
        /// Collects all descendants of the given units depth first: each unit's direct children are
        /// added, then everything below them, before moving on to the next unit. For units A and B,
        /// where A has child A1 and A1 has child A2, the result is A1, A2, followed by B's
        /// descendants. A and B themselves are not included.
        /// </summary>
        private OrganisationalUnitList GetOrgUnits(OrganisationalUnitList u)
        {
            OrganisationalUnitList ol = new OrganisationalUnitList();

            for (int i = 0; i <= u.Count - 1; i++)
            {
                if (u[i].OrganisationalUnits.Count > 0)
                {
                    ol.AddRange(u[i].OrganisationalUnits);
                    ol.AddRange(this.GetOrgUnits(u[i].OrganisationalUnits));
                }
            }
            return ol;
        }

        #endregion

        /// <summary>
        /// Post-redirect-get handler. The pressed button decides how the posted day, month and year
        /// move, checked in the order month back, month next, week next, week back; otherwise the
        /// fields are taken as typed. The originally posted values are kept in iDay, iMonth and
        /// iYear for when a target lies before the lookback limit.
        /// </summary>
        [HttpPost]
        public ActionResult Index(FormCollection collection)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            int iDay = Convert.ToInt32(collection["dayID"]);
            int iMonth = Convert.ToInt32(collection["monthID"]);
            int iYear = Convert.ToInt32(collection["yearID"]);

            if (collection["btnMonthBack"] != null)
            {
                int Day = Convert.ToInt32(collection["dayID"]);
                int Month = Convert.ToInt32(collection["monthID"]) - 1;
                int Year = Convert.ToInt32(collection["yearID"]);
                // Month navigation always lands on the first day. Going back from month 1 gives
                // month 0, which wraps to month 12 of the previous year.
                Day = 1;
                if (Month < 1)
                {
                    Month = 12;
                    Year--;
                }
                if (Month > 12)
                {
                    Month = 1;
                    Year++;
                }
                // A target month whose first day is earlier than ZeitgrenzeRueckblick is refused.
                // The error text goes into Session["_myError"] and the posted date is kept
                // unchanged.
                if (mgr.ZeitbegrenztesRueckblick && new DateTime(Year, Month, 1) < mgr.ZeitgrenzeRueckblick)
                {
                    string sErrorMessage = Resources.Resource.MSG_RUECKBLICKGRENZE_ERREICHT;
                    Session["_myError"] = sErrorMessage;
                    Day = iDay;
                    Month = iMonth;
                    Year = iYear;
                }
                TempData["Day"] = Day;
                TempData["Month"] = Month;
                TempData["Year"] = Year;
            }
            else if (collection["btnMonthNext"] != null)
            {
                int Day = Convert.ToInt32(collection["dayID"]);
                // Going forward from month 12 gives 13, which wraps to month 1 of the next year.
                // The day is reset to 1 as when going back.
                int Month = Convert.ToInt32(collection["monthID"]) + 1;
                int Year = Convert.ToInt32(collection["yearID"]);
                Day = 1;
                if (Month < 1)
                {
                    Month = 12;
                    Year--;
                }
                if (Month > 12)
                {
                    Month = 1;
                    Year++;
                }

                if (mgr.ZeitbegrenztesRueckblick && new DateTime(Year, Month, 1) < mgr.ZeitgrenzeRueckblick)
                {
                    string sErrorMessage = Resources.Resource.MSG_RUECKBLICKGRENZE_ERREICHT;
                    Session["_myError"] = sErrorMessage;
                    Day = iDay;
                    Month = iMonth;
                    Year = iYear;
                }
                TempData["Day"] = Day;
                TempData["Month"] = Month;
                TempData["Year"] = Year;
            }
            else if (collection["btnWeekNext"] != null)
            {
                int Day = Convert.ToInt32(collection["dayID"]);
                int Month = Convert.ToInt32(collection["monthID"]);
                int Year = Convert.ToInt32(collection["yearID"]);

                DateTime shownDate = new DateTime(Year, Month, Day);
                // The year of the day three days after the week's first day is used as the
                // week-numbering year, so the incremented week number belongs to the same year as
                // GetCalendarWeek's result.
                Year = DateTimeUtil.GetFirstDayOfWeek(shownDate).AddDays(3).Year;
                int calendarWeek = DateTimeUtil.GetCalendarWeek(shownDate) + 1;

                // A week number past 53 starts week 1 of the next year. If that week's Monday
                // falls in the year before, week 2 is used instead.
                if (calendarWeek > 53)
                {
                    calendarWeek = 1;
                    Year += 1;
                    DateTimeUtil.GetMondayDateOfWeek(calendarWeek, Year);
                    if (DateTimeUtil.GetMondayDateOfWeek(calendarWeek, Year).Year == Year - 1)
                    {
                        calendarWeek = 2;
                    }
                }

                DateTime nextWeek = DateTimeUtil.GetMondayDateOfWeek(calendarWeek, Year);

                Day = nextWeek.Day;
                Month = nextWeek.Month;
                Year = nextWeek.Year;

                // The limit check uses the first day of the target Monday's month, not the Monday
                // itself.
                if (mgr.ZeitbegrenztesRueckblick && new DateTime(Year, Month, 1) < mgr.ZeitgrenzeRueckblick)
                {
                    string sErrorMessage = Resources.Resource.MSG_RUECKBLICKGRENZE_ERREICHT;
                    Session["_myError"] = sErrorMessage;
                    Day = iDay;
                    Month = iMonth;
                    Year = iYear;
                }

                TempData["Day"] = Day;
                TempData["Month"] = Month;
                TempData["Year"] = Year;

            }
            else if (collection["btnWeekBack"] != null)
            {
                int Day = Convert.ToInt32(collection["dayID"]);
                int Month = Convert.ToInt32(collection["monthID"]);
                int Year = Convert.ToInt32(collection["yearID"]);

                DateTime shownDate = new DateTime(Year, Month, Day);
                Year = DateTimeUtil.GetFirstDayOfWeek(shownDate).AddDays(3).Year;
                int calendarWeek = DateTimeUtil.GetCalendarWeek(shownDate) - 1;

                // Going back from week 1 continues with the last week of the previous year.
                if (calendarWeek < 1)
                {
                    Year -= 1;
                    // The week number of 28 December is taken as the previous year's last week.
                    calendarWeek = DateTimeUtil.GetCalendarWeek(new DateTime(Year, 12, 28));
                }

                DateTime nextWeek = DateTimeUtil.GetMondayDateOfWeek(calendarWeek, Year);

                Day = nextWeek.Day;
                Month = nextWeek.Month;
                Year = nextWeek.Year;

                if (mgr.ZeitbegrenztesRueckblick && new DateTime(Year, Month, 1) < mgr.ZeitgrenzeRueckblick)
                {
                    string sErrorMessage = Resources.Resource.MSG_RUECKBLICKGRENZE_ERREICHT;
                    Session["_myError"] = sErrorMessage;
                    Day = iDay;
                    Month = iMonth;
                    Year = iYear;
                }

                TempData["Day"] = Day;
                TempData["Month"] = Month;
                TempData["Year"] = Year;

            }
            else
            {
                int Day = Convert.ToInt32(collection["dayID"]);
                int Month = Convert.ToInt32(collection["monthID"]);
                int Year = Convert.ToInt32(collection["yearID"]);

                // Typed input is clamped: months below 1 become 1 and months above 12 become 12.
                // An impossible day, such as 31 in month 4, becomes the month's last day, 30,
                // because constructing that DateTime throws.
                if (Month < 1)
                {
                    Month = 1;
                }
                if (Month > 12)
                {
                    Month = 12;
                }
                try
                {
                    new DateTime(Year, Month, Day);

                }
                catch (Exception e)
                {
                    Day = DateTime.DaysInMonth(Year, Month);
                }
                // Here only year and month are compared with ZeitgrenzeRueckblick. The limit's own
                // month stays reachable even when the limit lies after its first day, unlike in
                // the button branches.
                if (mgr.ZeitbegrenztesRueckblick)
                {
                    DateTime firstDayInCurrent = new DateTime(Year, Month, 1);
                    if (firstDayInCurrent.Year < mgr.ZeitgrenzeRueckblick.Year
                        || (firstDayInCurrent.Year == mgr.ZeitgrenzeRueckblick.Year
                            && firstDayInCurrent.Month < mgr.ZeitgrenzeRueckblick.Month))
                    {
                        string sErrorMessage = Resources.Resource.MSG_RUECKBLICKGRENZE_ERREICHT;
                        Session["_myError"] = sErrorMessage;
                        Day = iDay;
                        Month = iMonth;
                        Year = iYear;
                    }
                }
                TempData["Day"] = Day;
                TempData["Month"] = Month;
                TempData["Year"] = Year;
            }

            // The unit choice is only passed on when UnitSelect was posted. The search text is
            // always passed on, null included.
            if (collection["UnitSelect"] != null)
            {
                TempData["selectedUnit"] = collection["UnitSelect"];
            }

            TempData["searchMA"] = collection["search"];

            // Redirecting to the GET action lets it rebuild all view data from TempData and the
            // session.
            return RedirectToAction("Index");
        }
    }
}
