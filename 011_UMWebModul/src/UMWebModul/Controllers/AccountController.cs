/*
 * Handles login and logout against the AbsenceManager that each session keeps under "_mgr". Every
 * action first needs that manager, and without one the user is sent back to the start page.
 */
using System.Web.Mvc;
using EvroLor.AbsenceManagement;

namespace UMWebModul.Controllers
{
    public class AccountController : EvrolorController
    {
        //
        // GET: /Account/Login

        public ActionResult Login()
        {
            // The manager is missing when the database could not be reached at session start, so
            // the login form could not work.
            if (Session["_mgr"] == null)
                return RedirectToAction("Index", "Home");
            return View();
        }

        //
        // POST: /Account/Login

        /// <summary>
        /// Logs the session's manager in with login name and password; then on to the entry asked for before the
        /// login (Entry/Details), else to the request form.
        /// </summary>
        [HttpPost]
        public ActionResult Login(FormCollection collection)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            if (mgr == null)
                return RedirectToAction("Index", "Home");

            string userName = collection["UserName"];
            string message = string.Empty;
            // A blank name gets no ID and so never reaches the password check.
            ulong? id = string.IsNullOrWhiteSpace(userName) ? null : mgr.GetUserIDByLoginName(userName.Trim());
            if (id.HasValue && mgr.AuthenticateUser(id.Value, collection["Password"], ref message, false, false))
            {
                if (mgr.DetailsId > 0)
                    return RedirectToAction("Details", "Entry", new { id = mgr.DetailsId });
                return RedirectToAction("Index", "Application");
            }

            ViewBag.UserName = userName;
            // The manager's own message is shown when it set one, otherwise the generic login
            // error text.
            ViewBag.Message = string.IsNullOrEmpty(message) ? Resources.Resource.TXT_LOG_IN_ERROR : message;
            return View();
        }

        //
        // GET: /Account/LogOff

        public ActionResult LogOff()
        {
            AbsenceManager mgr = Session["_mgr"] as AbsenceManager;
            if (mgr != null)
                mgr.Logout();
            // Logout runs before the session is abandoned, because abandoning it drops the only
            // reference to the manager.
            Session.Abandon();
            return RedirectToAction("Login");
        }
    }
}
