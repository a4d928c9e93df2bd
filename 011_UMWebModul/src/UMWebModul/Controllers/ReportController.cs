/*
 * Serves the attendance report page from the absence manager stored in the session. The GET action
 * sends unauthenticated or session-less visitors away, then fills ViewData with the sorted
 * authorised organisational units and the users the view may report on. The POST action reads the
 * chosen start date and unit from the form and puts them in TempData. It then redirects back to
 * the GET action, so those values cross exactly one request. GetOrgUnits supplies the descendants
 * of the authorised units when the logged user has ID 0.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using EvroLor.UserManagement;
using EvroLor.Utils;
using AbsenceManagement = EvroLor.AbsenceManagement;

namespace UMWebModul.Controllers
{
    public class ReportController : EvrolorController
    {
        /// <summary>
        ///  Übersicht über Anwesenheitsreports
        /// </summary>
        public ActionResult Index()
        {
            if (Session["_mgr"] == null)
            {
                return RedirectToAction("Index", "Home");
            }

            if ((Session["_mgr"] as AbsenceManagement.AbsenceManager).LoggedUser.Authenticated == false)
            {
                return RedirectToAction("Login", "Account");
            }

            ViewData["OrganisationalUnits"] =
                (Session["_mgr"] as AbsenceManagement.AbsenceManager).AuthOrgUnits.FlattenTree().OrderBy(x => x.GetFullOrgUnitPath()).ToList();

            // Defaults the selection so the view never reads a null unit.
            if (TempData["selectedUnit"] == null)
            {
                TempData["selectedUnit"] = "";
            }

            List<AbsenceUser> users = new List<AbsenceUser>();
            OrganisationalUnitList leaderUnits = new OrganisationalUnitList();
            ulong userId = (Session["_mgr"] as AbsenceManagement.AbsenceManager).LoggedUser.ID;

            // With ID 0 the user gets every authorised unit plus all their descendants; otherwise
            // only the units that user leads.
            if (userId == 0)
            {
                leaderUnits.AddRange((Session["_mgr"] as AbsenceManagement.AbsenceManager).AuthOrgUnits);
                leaderUnits.AddRange(GetOrgUnits((Session["_mgr"] as AbsenceManagement.AbsenceManager).AuthOrgUnits));
            }
            else
            {
                leaderUnits = (Session["_mgr"] as AbsenceManagement.AbsenceManager).GetLeaderOrgUnitOfUser(userId, 3);
            }
            

            foreach (AbsenceOrganisationalUnit rootunit in leaderUnits)
            {
                users.AddRange((Session["_mgr"] as AbsenceManagement.AbsenceManager).GetUserListOnlyInOrgUnitWithAlias(rootunit, 1, 0));
            }

            // Adds the logged user when no listed unit contains them, so their own entry is always
            // selectable.
            if (userId != 0 && !users.Any(m => m.ID == userId))
            {
                users.Add((Session["_mgr"] as AbsenceManagement.AbsenceManager).LoggedUser);
            }
            

            ViewData["UserList"] = users
                .OrderBy(x => x.UserFullName)
                .ToList();

            return View();

        }

        [HttpPost]
        public ActionResult Index(FormCollection collection)
        {
            TempData["dateStart"] = collection["datepickerStart"];

            DateTime dt;
            dt = DateTime.Now;

            // A missing or invalid day, month or year throws (for example month 13 or year 0), and
            // dt then stays today.
            try
            {
                if (TempData["dateStart"] != null)
                    dt = new DateTime(Convert.ToInt32(collection["startYearDP"]), Convert.ToInt32(collection["startMonthDP"]), Convert.ToInt32(collection["startDayDP"]));
            }
            catch { }

            TempData["dateStart"] = dt.ToShortDateString();
            // The invariant "d" format gives month/day/year, so day 5 of month 3 becomes 03/05/
            // followed by the year.
            string dts = dt.ToString("d", System.Globalization.CultureInfo.InvariantCulture);

            TempData["dpStart"] = dts;

            if (collection["UnitSelect"] != null)
                TempData["selectedUnit"] = collection["UnitSelect"];
            
            return RedirectToAction("Index");
        }

        private OrganisationalUnitList GetOrgUnits(OrganisationalUnitList u)
        {
            OrganisationalUnitList ul = new OrganisationalUnitList();
            // Returns only descendants, depth-first by level: root A with child B and grandchild C
            // yields B, then C.
            for (int l = 0; l <= u.Count - 1; l++)
            {
                if (u[l].OrganisationalUnits.Count > 0)
                {
                    ul.AddRange(u[l].OrganisationalUnits);
                    ul.AddRange(GetOrgUnits(u[l].OrganisationalUnits));
                }
            }
            return ul;
        }
    }
}
