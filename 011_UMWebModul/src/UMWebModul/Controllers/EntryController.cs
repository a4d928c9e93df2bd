/*
 * Serves the absence-request pages of the web module: lists of calendar entries, one entry's
 * details with its action buttons, and the status changes those buttons trigger. Every data action
 * casts Session["_mgr"] to AbsenceManager; without it the user goes to Home, and without a
 * logged-in user to Login. Index and All pass GetCurrentEntries (pending only or all) to the view.
 * Details GET loads one entry, checks view rights and sets its web status text, then AddButtons
 * sets the button flags and FillInformationForm fills the user info panel. Details POST maps the
 * pressed button to a status transition and redirects back to Index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using EvroLor.AbsenceManagement;
using EvroLor.UserManagement;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using UMWebModul.LocaleServices;
using Evrolor.Zeiterfassung.Logic;

namespace UMWebModul.Controllers
{
    /// <summary>
    /// Derives from EvrolorController, whose static ZEIsActive check decides whether closed-month
    /// rules apply when cancelling entries.
    /// </summary>
    public class EntryController : EvrolorController
    {
        //
        // GET: /Entry/

        /// <summary>
        /// View the Entry with all user changed by the active user
        /// </summary>   
        public ActionResult Index()
        {
            // Without a manager in the session nothing can be looked up, so this check must come
            // before the cast on the next line.
            if (Session["_mgr"] == null)
                return RedirectToAction("Index", "Home");
            AbsenceManager manager = (AbsenceManager)Session["_mgr"];
            // The session manager can exist while its user is not logged in, so authentication is
            // checked separately.
            if (!manager.LoggedUser.Authenticated)//Login 
                return RedirectToAction("Login", "Account");//Login 

            //Start Datum für Anzeige yyyyMMdd
            DateTime startdate = manager.GetVisibleDateInWeb();
            // The start date uses the current culture's short date pattern ("d"), so its layout
            // follows the request culture rather than a fixed format.
            string startVisibleDate = startdate.ToString("d", System.Globalization.CultureInfo.CurrentCulture);
            // TempData survives until it is read, so the view can show from which date on entries
            // are listed.
            TempData["startVisibleDate"] = startVisibleDate;

            // false selects pending entries and deputy requests that still need action; see
            // GetCurrentEntries.
            ViewData["GetCurrentEntries"] = GetCurrentEntries(false);
            return View();
        }

        /// <summary>
        /// View the Entry with all user
        /// </summary>   
        public ActionResult All()
        {
            if (Session["_mgr"] == null)
                return RedirectToAction("Index", "Home");
            AbsenceManager manager = (AbsenceManager)Session["_mgr"];
            if (!manager.LoggedUser.Authenticated)//Login 
                return RedirectToAction("Login", "Account");//Login 

            //Start Datum für Anzeige yyyyMMdd
            DateTime startdate = manager.GetVisibleDateInWeb();
            string startVisibleDate = startdate.ToString("d", System.Globalization.CultureInfo.CurrentCulture);
            TempData["startVisibleDate"] = startVisibleDate;

            // true lists every entry of the visible period for the reachable users plus the deputy
            // entries, under a different ViewData key than Index.
            ViewData["GetAllEntries"] = GetCurrentEntries(true);
            return View();
        }

        //
        // POST: /Entry/

        [HttpPost]
        public ActionResult Index(FormCollection collection)
        {
            // The posted form is not read; posting here only reloads the list.
            return RedirectToAction("Index");
        }

        //
        // GET: /Entry/Details/5

        public ActionResult Details(ulong? id)
        {
            // A missing id is handled the same way as a missing session.
            if (Session["_mgr"] == null || !id.HasValue)
                return RedirectToAction("Index", "Home");
            // When not logged in, the requested id is parked in the manager's DetailsId so that a
            // call after login can show the same entry.
            if (!(((AbsenceManager)Session["_mgr"]).LoggedUser.Authenticated))
            {
                ((AbsenceManager)Session["_mgr"]).DetailsId = id.Value;                
                return RedirectToAction("Login", "Account");
            }

            // A stored DetailsId overrides the id from the URL and is reset to 0 at once, so it is
            // used once: DetailsId 42 with URL id 7 shows entry 42, and the next call shows
            // whatever the URL asks for.
            ulong idFromSession = ((AbsenceManager)Session["_mgr"]).DetailsId;
            if (idFromSession > 0)
            {
                id = idFromSession;
                ((AbsenceManager)Session["_mgr"]).DetailsId = 0;
            }

            CalendarEntry cal = null;
            if (id != null)
                cal = ((AbsenceManager)Session["_mgr"]).GetCalendarEntryByID(id.Value, true);

            // An entry with ID 0 counts as not found; the error text goes into Session["_myError"]
            // and the user is sent to the list.
            if (cal == null || cal.ID == 0)
            {
                string _err = "Kein entsprechendes Eintrag gefunden!";
                Session["_myError"] = _err;
                return RedirectToAction("Index", "Entry");
            }

            // ID of the logged user; elsewhere in this controller ID 0 is treated as the admin.
            var curUserId = ((AbsenceManager)Session["_mgr"]).LoggedUser.ID;

            // Viewing needs either the manager's right to see entries of the entry's user or being
            // a deputy of this entry; if both fail, an error and the list follow.
            if (!((AbsenceManager)Session["_mgr"]).MayViewEntriesOfUser(cal.User) && !cal.isDeputy(curUserId))
            {
                string _err = "Kein Recht den ausgewählten Eintrag zu sehen!";
                Session["_myError"] = _err;
                return RedirectToAction("Index", "Entry");
            }

            //Add first Year of entry because of 31.12-01.01 entrys maybe other region day        
            cal.User.ActualRegionHolidays.AddRange(((AbsenceManager)Session["_mgr"]).GetHolidayListOfUser(cal.User));
            // Same session object as the casts above, held in a local from here on.
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"]; 
            // Users with UM_USR_RESTRICTED_TIMELINE get a fixed deputy-request status text; ID 0
            // is excluded.
            if (mgr.LoggedUser.ID != 0 && mgr.LoggedUser.HasAuthorisation("UM_USR_RESTRICTED_TIMELINE"))
                cal.ActualStatusForWeb = "Stellvertreteranfrage(Beantragung)";

            // The web status text is derived from the change history only when there is one;
            // otherwise ActualStatusWebString stays as loaded.
            if (cal.ChangeEntries.Count > 0)
            {
                // The last list element is taken as the current change.
                var lastCalEntry = cal.ChangeEntries.Last();
                bool isDeputyView = false;

                // DEPUTY_MUST_APPROVE is compared with "1" and the result passed to
                // isStellvetreterMussGenehmigt; the deputy view also needs the entry not to be in
                // APPROVAL yet.
                if ((cal.isStellvetreterMussGenehmigt(mgr.GetGlobalParameter("DEPUTY_MUST_APPROVE") == "1")) && cal.ActualStatus != "APPROVAL") //muss genehmigt sein
                {
                    // The logged user must be entered as deputy with status DEPUTY_APPROVED or
                    // DEPUTY_STANDARD.
                    if ((cal.isDeputyAndStatus(mgr.LoggedUser.ID, EvroLor.Utils.DeputyStatus.DEPUTY_APPROVED) || cal.isDeputyAndStatus(mgr.LoggedUser.ID, EvroLor.Utils.DeputyStatus.DEPUTY_STANDARD)))  //der geladener Mitarbeiter ist als Deputy und Genehmigt eingetragen
                    {
                        if (mgr.LoggedUser.ID != 0)
                        {
                            cal.ActualStatusWebString = "Stellvertretung";
                            // "Stellvertretung" is the marker AddButtons tests to offer only the
                            // deputy accept and reject buttons.
                            isDeputyView = true;
                        }
                    }
                }

                // Otherwise the web status shows the ChangeID of the newest change, for example
                // APPLICATION.
                if (!isDeputyView)
                    cal.ActualStatusWebString = lastCalEntry.ChangeID;
            }
            // When the entry type hides comments, only a leader or assistant of the entry's user
            // keeps the comment; for everybody else it is replaced by an empty string.
            if (!cal.Type.IsCommentVisible)
            {
                if (!mgr.IsLoggedUserLeaderOrAssistentOfUser(cal.User.ID))
                {
                    cal.Comment = ""; //allows show inside modal     
                }
            }
            
            // The view gets the adjusted entry; AddButtons has to run after the status text is
            // set, because it tests ActualStatusWebString.
            ViewData["Calendarentry"] = cal;
            AddButtons(cal, curUserId);

            // FillInformationForm loads the entry again by ID to fill the user and leave panel.
            FillInformationForm(cal.ID);

            return View();
        }

        //
        // POST: /Entry/Details/5

        [HttpPost]
        public ActionResult Details(string id, FormCollection collection)
        {
            // An id that is not a number becomes the default from ToULongOrDefault.
            ulong idVal = id.ToULongOrDefault();
            // The entry is loaded fresh; the form tells only which button was pressed, not any
            // entry data.
            CalendarEntry cal = ((AbsenceManager)Session["_mgr"]).GetCalendarEntryByID(idVal, true);

            // A form posts only the submit button that was clicked, so normally one branch below
            // applies, but the checks are separate ifs and not an else chain.
            if (collection["btnApplyEntry"] != null)
            {
                // topMessage is passed by ref so SetCalendarEntry can write a message into it.
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "APPLICATION", false, ref topMessage);
            }
            if (collection["btnApproveEntry"] != null)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "APPROVAL", false, ref topMessage);
                // After an approval, SchattenArbeitszeitsaldoNachCalEntry is run for the entry on
                // the business facade.
                SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(cal);
            }
            if (collection["btnDismiss"] != null && cal != null)
            {
                string topMessage = string.Empty;
                // SetCalendarEntry returns an object id; a value above 0 is read as success.
                ulong objId = ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "DISAPPROVAL", false, ref topMessage);
                if (objId > 0)
                {
                    AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
                    var msgs = mgr.GetLastActionInfo();
                }

            }
            // btnAcceptDeputy and btnStellvertretungAnnehmen below both lead to DEPUTYAPPROVAL, so
            // either button name works.
            if (collection["btnAcceptDeputy"] != null)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "DEPUTYAPPROVAL", false, ref topMessage);
            }
            if (collection["btnRejectDeputy"] != null)
            {
                // Deputy rejection sets DISAPPROVAL with DEPUTYDISAPPROVAL as an extra argument,
                // unlike btnStellvertretungAblehnen below, which sets DEPUTYDISAPPROVAL directly.
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "DISAPPROVAL", false, ref topMessage, false, "DEPUTYDISAPPROVAL");
            }
            // Collects a cancel transition that is applied only at the end, after another check;
            // empty means no cancel button led to one.
            string cancelStatus = string.Empty;
            // btnCancelEntryAntrag counts only when the manager reports CANCELAPPLICATION as the
            // allowed cancel type for this entry.
            if (collection["btnCancelEntryAntrag"] != null)
                if (((AbsenceManager)Session["_mgr"]).CheckIfCancelOrCancelApplication(cal) == "CANCELAPPLICATION")
                    cancelStatus = "CANCELAPPLICATION";
            // btnCancelEntry counts only when the manager reports a direct CANCELATION as allowed.
            if (collection["btnCancelEntry"] != null)
                if (((AbsenceManager)Session["_mgr"]).CheckIfCancelOrCancelApplication(cal) == "CANCELATION")               
                    cancelStatus = "CANCELATION";                
            if (collection["btnStornierenBeantragen"] != null)//Canceling request "Stornieren beantragen" yellow button
            {
                // Whether the manager allows a direct cancel or only a cancel request, this button
                // always asks for CANCELAPPLICATION.
                var storno = ((AbsenceManager)Session["_mgr"]).CheckIfCancelOrCancelApplication(cal);
                if (storno == "CANCELATION" || storno == "CANCELAPPLICATION")  //normaler Antrag 
                    cancelStatus = "CANCELAPPLICATION";                              //and PLAN
            }
            if (collection["btnStellvertretungAnnehmen"] != null)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "DEPUTYAPPROVAL", false, ref topMessage);
            }
            if (collection["btnStellvertretungAblehnen"] != null)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "DEPUTYDISAPPROVAL", false, ref topMessage);
            }
            // btnGenehmigen does not use SetCalendarEntry: it sets BeatragtStatus to APPROVAL,
            // hands the entry to CalendarEntryServices.ChangeCalendarEntry and then runs the
            // facade recalculation.
            if (collection["btnGenehmigen"] != null)
            {
                AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
                cal.BeatragtStatus = "APPROVAL";
                UMWebModul.LocaleServices.CalendarEntryServices.ChangeCalendarEntry(cal, mgr);

                SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(cal);
            }
            if (collection["btnAblehnen"] != null)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "DISAPPROVAL", false, ref topMessage);
            }
            if (collection["btnStornoAnnehmen"] != null)//Entry cancel Green buttom (approval of the cancelling request)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "CANCELATION", false, ref topMessage);
            }
            // btnAnwenden sets APPROVAL without the facade recalculation that btnApproveEntry and
            // btnGenehmigen run.
            if (collection["btnAnwenden"] != null)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "APPROVAL", false, ref topMessage);               
            }
            if (collection["btnStornoAblehnen"] != null)//Entry cancel Red buttom (cancel the cancelling request)
            {
                string topMessage = string.Empty;
                // Rejecting a cancel request depends on the current status; an entry still in
                // APPLICATION is set to APPROVAL.
                if (cal.ActualStatus == "APPLICATION")//antrag and storno-antrag
                {
                    ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "APPROVAL", false, ref topMessage);
                }
                else if (cal.ActualStatus == "CANCELAPPLICATION")//Storno-antrag
                {
                    // A rejected cancel request restores the status before it, the second-to-last
                    // change: history CREATE, APPLICATION, APPROVAL, CANCELAPPLICATION returns the
                    // entry to APPROVAL. With fewer than two changes nothing is done.
                    if (cal.ActualStatus != null && cal.ChangeEntries.Count >= 2)
                    {
                        var newEntry = cal.ChangeEntries[cal.ChangeEntries.Count - 2];
                        ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, newEntry.ChangeID, false, ref topMessage);
                                                
                        SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(cal);
                    }
                }
                else //Storno 
                {
                    ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "CANCELATION", false, ref topMessage);
                }
            }
            // btnStorno cancels directly and then runs the facade recalculation.
            if (collection["btnStorno"] != null)
            {
                string topMessage = string.Empty;
                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "CANCELATION", false, ref topMessage);

                SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(cal);
            }
            // Applies the cancel type chosen above.
            if (cancelStatus.Length > 0)
            {
                string topMessage = string.Empty;
                // The allowed cancel type is asked again; only when it still equals the chosen one
                // is that type applied.
                if (((AbsenceManager)Session["_mgr"]).CheckIfCancelOrCancelApplication(cal) == cancelStatus)
                {
                    // With time recording active, entries of class ZE_MOD_ABSENCE_DAYS can no
                    // longer be cancelled once the month of their start is closed for that user.
                    if (EvrolorController.ZEIsActive())//beim abschliessen der letzten Kalenderperiode                   
                    {
                        if(cal.Type.CalClass.Equals("ZE_MOD_ABSENCE_DAYS"))
                        {
                            if(SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(cal.User.ID, cal.EntryStart))
                            {
                                // Month name and year of the entry start, in the current culture.
                                string monat = cal.EntryStart.ToString("MMMM yyyy");
                                string msg = "Keine Stornierung möglich - Monat (" + monat + ") bereits abgeschlossen / Cancellation not possible - Month (" + monat + ") has already been closed";
                                // The refusal is logged and handed to TempData and ViewBag; the
                                // entry is left as it is.
                                AppLogManager.Info(msg);
                                TempData.Add("msg", msg);
                                ViewBag.Message = msg;
                            }
                            else
                            {
                                ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, cancelStatus, false, ref topMessage);
                                SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(cal);                                
                            }
                        }
                        else
                        {
                            ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, cancelStatus, false, ref topMessage);
                        }
                    }
                    else
                    {
                        ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, cancelStatus, false, ref topMessage);
                    }                   
                }
                else
                {
                    // When the type no longer matches and the entry is already in
                    // CANCELAPPLICATION, the action returns null, which MVC turns into an empty
                    // response with no redirect; otherwise the entry is set to CANCELAPPLICATION.
                    if (cal.ActualStatus == "CANCELAPPLICATION")   //nur CANCELAPPLICATION weitere Prüfungen einbauen um Fehlverhalten damit zu unterbinden
                        return null;
                    ((AbsenceManager)Session["_mgr"]).SetCalendarEntry(cal, "CANCELAPPLICATION", false, ref topMessage);
                }
            }
            // Any message from the manager's last action sets the flag to "OK"; the content of the
            // messages is not read.
            string check = String.Empty;
            foreach (ActionMessageEX msg in ((AbsenceManager)Session["_mgr"]).GetLastActionInfo())  //ActionMessageEX is extended with the log message value
            {
                check = "OK";
            }
            if (check.Length > 0)
            {
                TempData["msg"] = check;
            }
            else
                TempData["msg"] = null;
            // Redirecting makes the browser load the refreshed list with a GET.
            return RedirectToAction("Index");
        }

        //
        // GET: /Entry/Create

        public ActionResult Create()
        {
            // Only returns the view.
            return View();
        }

        //
        // POST: /Entry/Create
        [HttpPost]
        public ActionResult Create(FormCollection collection)
        {
            // The try only wraps the redirect; the form is not read or stored.
            try
            {
                return RedirectToAction("Index");
            }
            catch
            {
                return View();
            }
        }

        //
        // GET: /Entry/Edit/5

        public ActionResult Edit(int id)
        {
            // Only returns the view; id is not used.
            return View();
        }

        //
        // POST: /Entry/Edit/5

        [HttpPost]
        public ActionResult Edit(int id, FormCollection collection)
        {
            // The try only wraps the redirect; id and form are not read.
            try
            {
                return RedirectToAction("Index");
            }
            catch
            {
                return View();
            }
        }

        //
        // GET: /Entry/Delete/5

        public ActionResult Delete(int id)
        {
            // Only returns the view; id is not used.
            return View();
        }

        //
        // POST: /Entry/Delete/5
        [HttpPost]
        public ActionResult Delete(int id, FormCollection collection)
        {
            // The try only wraps the redirect; id and form are not read.
            try
            {
                return RedirectToAction("Index");
            }
            catch
            {
                return View();
            }
        }

        /// <summary>
        /// Method to prepare the entries which are shown in the webmodul under 'Antraege' aka "Entry"
        /// Logically, the following entries must be shown:
        ///     Entries under the responsibility of the logged user
        ///     Entries under the responsibility of the logged user's org units
        ///     Entries where the logged user is registered as deputy
        ///     Entries of the logged user
        /// </summary>
        /// <param name="allEntries">If true, all entries are given.
        ///                          Else: only the pending entries are given.</param>
        /// <returns>The relevant entries as a CalendarEntry list</returns>
        [NonAction]
        public List<CalendarEntry> GetCurrentEntries(bool allEntries)
        {
            // mgr and the repeated casts of Session["_mgr"] below all refer to the same
            // AbsenceManager.
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            var loggedUserId = ((AbsenceManager)Session["_mgr"]).LoggedUser.ID;// We have to switch to the logged user because we can impersonate to any user      

            DateTime from = new DateTime(DateTime.Now.Year, 1, 1);
            DateTime to = new DateTime(((AbsenceManager)Session["_mgr"]).GetCalendarEntriesYearsList().Max, 12, 31);
            
            // Collects the org units whose users are included.
            var tree = new OrganisationalUnitList();
            
            var users = new List<AbsenceUser>();
            
            // ID 0 is the admin: all authorised org units plus every unit below them, via
            // GetOrgUnits, are used.
            if (loggedUserId == 0)//admin
            {                
                tree.AddRange(((AbsenceManager)Session["_mgr"]).AuthOrgUnits);                
                tree.AddRange(GetOrgUnits(((AbsenceManager)Session["_mgr"]).AuthOrgUnits));               
            }
            else
            {
                // Other users get the org units they lead, from GetLeaderOrgUnitOfUser with the
                // argument 3.
                tree = ((AbsenceManager)Session["_mgr"]).GetLeaderOrgUnitOfUser(loggedUserId, 3);
            }

            //Create List of all users the selected user has access to
            foreach (AbsenceOrganisationalUnit item in tree)
            {
                // Users are gathered per org unit with the arguments 1 and 0 as passed.
                users.AddRange(((AbsenceManager)Session["_mgr"]).GetUserListOnlyInOrgUnitWithAlias(item, 1, 0));
            }

            // The user list should always include the logged user!
            if (!users.Any(m => m.ID == loggedUserId))
            {
                users.Add(((AbsenceManager)Session["_mgr"]).LoggedUser);
            }

            var actYear = mgr.GetCalendarEntriesYearsList();//for caching
            // The period runs from the manager's visible date, the same one Index shows, to the
            // last second of the latest year in the entry-years list: a Max of Y gives 31 December
            // of Y at 23:59:59.
            from = mgr.GetVisibleDateInWeb();            
            to = new DateTime(actYear.Max, 12, 31, 23, 59, 59);

            List<CalendarEntry> currentEntries = new List<CalendarEntry>();

            //getCalendarEntriesOfUsers is pretty heavy so cal it only once

            if (allEntries)//alle Antraege
            {
                // All entries of the collected users in the period; this call is made once per
                // request.
                currentEntries = ((AbsenceManager)Session["_mgr"]).GetCalendarEntriesOfUsers(users, from, to, false, true);

                //Hole die Eintraege, bei denen der Anwender als Stellvertreter eingetragen ist

                List<AbsenceUser> curAbsenceUsers = new List<AbsenceUser>();
                // The deputy lookup is made for the logged user only.
                curAbsenceUsers.Add(mgr.LoggedUser);

                // Deputy entries are added without the status filter used for the pending list;
                // payouts, credits, surcharges and reductions are skipped, and an entry whose ID
                // is already in the list is not added twice.
                foreach (CalendarEntry calEntry in mgr.GetCalendarEntriesOfDeputies(curAbsenceUsers, from, to, true, false))
                {
                    if (!(calEntry.Type.IstAusZahlung || calEntry.Type.IstGutSchrift || calEntry.Type.IstZuschlageEntry || calEntry.Type.IstReduzierung)) //Only from table Calentries (not CalendarAccountChanges)                
                        if (!currentEntries.Exists(delegate(CalendarEntry c) { return c.ID == calEntry.ID; }))//if the Entry ist not in currentEntries
                        {
                            currentEntries.Add(calEntry);
                        }
                }
            }
            else if (!allEntries)//pending entries
            {
                // Pending entries of the collected users that the manager lets the logged user
                // see.
                currentEntries = ((AbsenceManager)Session["_mgr"]).GetPendingEntriesCanView(users, from, to);

                //Antraege, bei denen man Stellvertreter ist
                List<AbsenceUser> deputyUsers = new List<AbsenceUser>();
                deputyUsers.Add(((AbsenceManager)Session["_mgr"]).LoggedUser);

                // Deputy entries here must pass EntryIsShownInApplication, which drops finished
                // statuses such as APPROVAL or CANCELATION.
                foreach (CalendarEntry calEntry in ((AbsenceManager)Session["_mgr"]).GetCalendarEntriesOfDeputies(deputyUsers, from, to, true, false).FindAll(EntryIsShownInApplication))
                {
                    if (!(calEntry.Type.IstAusZahlung || calEntry.Type.IstGutSchrift || calEntry.Type.IstZuschlageEntry || calEntry.Type.IstReduzierung))
                        if (!currentEntries.Exists(delegate(CalendarEntry c) { return c.ID == calEntry.ID; }))//if the Entry ist not in currentEntries
                        {
                            currentEntries.Add(calEntry);
                        }
                }
            }
            // Remove payouts, credits, surcharges and reductions
            currentEntries = currentEntries.Where(c =>

                !c.Type.IstAusZahlung &&
                !c.Type.IstGutSchrift &&
                !c.Type.IstZuschlageEntry &&
                !c.Type.IstReduzierung
                ).ToList();


            // Sort descending by start date
            currentEntries.Sort((cd1, cd2) => DateTime.Compare(cd2.EntryStart, cd1.EntryStart));
            // Newest first by EntryStart; List.Sort is not stable, so entries with the same start
            // keep no fixed order.
            return currentEntries;
        }

        /// <summary>
        /// Predicate for the pending list. Final statuses and entries without history are dropped
        /// first; then admin, UM_ENTRY_CHANGE_ALL, the entry's own user and its deputies see the
        /// entry. Anyone else sees it only as a leader at level 1 or 2 of the entry user's unit,
        /// and only while the newest change is still an open step.
        /// </summary>
        private bool EntryIsShownInApplication(CalendarEntry ce)
        {
            if (ce.ActualStatus == "APPROVAL" || ce.ActualStatus == "DISAPPROVAL" || ce.ActualStatus == "DELETION" || ce.ActualStatus == "CANCELATION" || ce.ActualStatus == "DEPUTYDISAPPROVAL")
                return false;
            if (ce.ChangeEntries.Count == 0)
                return false;
            bool isOU_2 = false;
            if (((AbsenceManager)Session["_mgr"]).LoggedUser.ID == 0 || ((AbsenceManager)Session["_mgr"]).LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL"))
                return true;
            if (ce.User.ID == ((AbsenceManager)Session["_mgr"]).LoggedUser.ID)
                return true;
            if (ce.isDeputy(((AbsenceManager)Session["_mgr"]).LoggedUser.ID))
                return true;
            // The entry user's org unit must be in the authorised trees, and its
            // OrgUnitLevelOfLoggedUser must be 1 or 2.
            int i = ce.User.OrgUnit.ID;
            if (((AbsenceManager)Session["_mgr"]).AuthOrgUnits.IDExistsInTrees(i))
            {
                int iLevel = ((AbsenceOrganisationalUnit)((AbsenceManager)Session["_mgr"]).AuthOrgUnits.GetOrganisationalUnitByIDInTrees(i)).OrgUnitLevelOfLoggedUser;
                if (iLevel == 1 || iLevel == 2)
                    isOU_2 = true;
            }
            if (isOU_2)
            {
                // PARTIALAPPROVAL counts as open only while the logged user has not given a
                // partial approval yet.
                if (ce.ChangeEntries.Last().ChangeID == "CREATE" ||
                    ce.ChangeEntries.Last().ChangeID == "APPLICATION" ||
                    ce.ChangeEntries.Last().ChangeID == "DEPUTYAPPROVAL" ||
                    ce.ChangeEntries.Last().ChangeID == "CANCELAPPLICATION" ||
                    (ce.ChangeEntries.Last().ChangeID == "PARTIALAPPROVAL" && !ce.HasPartialApprovalBy(((AbsenceManager)Session["_mgr"]).LoggedUser))
                    )
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Like EntryIsShownInApplication but without the status filter for owners, admins and
        /// level 1 or 2 leaders; deputies see the entry only while its status is not APPROVAL,
        /// DISAPPROVAL, DELETION or CANCELATION.
        /// </summary>
        private bool EntryIsShownAll(CalendarEntry ce)
        {
            if (ce.ChangeEntries.Count == 0)
                return false;
            if (((AbsenceManager)Session["_mgr"]).LoggedUser.ID == 0 || ((AbsenceManager)Session["_mgr"]).LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL"))
                return true;
            if (ce.User.ID == ((AbsenceManager)Session["_mgr"]).LoggedUser.ID)
                return true;
            if (ce.isDeputy(((AbsenceManager)Session["_mgr"]).LoggedUser.ID)
                && ce.ActualStatus != "APPROVAL"
                && ce.ActualStatus != "DISAPPROVAL"
                && ce.ActualStatus != "DELETION"
                && ce.ActualStatus != "CANCELATION")
                return true;
            int i = ce.User.OrgUnit.ID;
            if (((AbsenceManager)Session["_mgr"]).AuthOrgUnits.IDExistsInTrees(i))
            {
                int iLevel = ((AbsenceOrganisationalUnit)((AbsenceManager)Session["_mgr"]).AuthOrgUnits.GetOrganisationalUnitByIDInTrees(i)).OrgUnitLevelOfLoggedUser;
                if (iLevel == 1 || iLevel == 2)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Flattens the tree below the given units, depth first; the given units themselves are not
        /// included, which is why the admin branch adds AuthOrgUnits separately. A unit A with
        /// child B, and B with child C, gives B, C. Recursion goes as deep as the tree.
        /// </summary>
        private OrganisationalUnitList GetOrgUnits(OrganisationalUnitList u)
        {
            OrganisationalUnitList temp = new OrganisationalUnitList();
            for (int j = 0; j <= u.Count - 1; j++)
            {
                if (u[j].OrganisationalUnits.Count() > 0)
                {
                    temp.AddRange(u[j].OrganisationalUnits);
                    temp.AddRange(this.GetOrgUnits(u[j].OrganisationalUnits));
                }
            }
            return temp;
        }

        /// <summary>
        /// Fills the info panel of the details page from the entry's user and the current year's
        /// vacation statistics. When no statistics are returned it stops early, leaving every Info_
        /// key and FeierTag unset.
        /// </summary>
        void FillInformationForm(ulong id)
        {
            //Calk Hintergrund
            CalendarEntry cal = ((AbsenceManager)Session["_mgr"]).GetCalendarEntryByID(id, true);
            AbsenceUser user = cal.User;

            // Statistics for the current calendar year up to the end of the year given by
            // AbsenceManagementUtil.EndOfYear.
            VacationYearStatistics yearStats = ((AbsenceManager)Session["_mgr"]).GetVacationYearStatisticsForUserWithID(user.ID, DateTime.Now.Year, AbsenceManagementUtil.EndOfYear(DateTime.Now.Year), false);

            if (yearStats == null)
            {
                return;
            }

            ViewData["Info_userName"] = user.UserFullName;
            ViewData["Info_userOrgUnit"] = user.OrgUnit.Name;

            // Region label is the holiday list name, or "Parent (Child)" when the list has a
            // parent with a name.
            string region = user.DefaultHolidayDateList.DateListName;
            if (user.DefaultHolidayDateList.Parent != null
             && !String.IsNullOrEmpty(user.DefaultHolidayDateList.Parent.DateListName))
            {
                region = user.DefaultHolidayDateList.Parent.DateListName + " (" + user.DefaultHolidayDateList.DateListName + ")";
            }
            ViewData["Info_userRegion"] = region;

            List<WorkDay> activeDays = user.WorkDays.ToList();
            List<WorkDay> sortedDays = new List<WorkDay>();

            // Monday to Sunday in order, with a zero-hour placeholder for each day without work
            // time.
            AddTag(sortedDays, activeDays, WorkWeekDay.Montag);
            AddTag(sortedDays, activeDays, WorkWeekDay.Dienstag);
            AddTag(sortedDays, activeDays, WorkWeekDay.Mittwoch);
            AddTag(sortedDays, activeDays, WorkWeekDay.Donnerstag);
            AddTag(sortedDays, activeDays, WorkWeekDay.Freitag);
            AddTag(sortedDays, activeDays, WorkWeekDay.Samstag);
            AddTag(sortedDays, activeDays, WorkWeekDay.Sonntag);

            ViewData["Info_Workdays"] = sortedDays;
            // "0.##" prints at most two decimals and drops trailing zeros: 12.50 shows as 12.5 and
            // 3.00 as 3, with the current culture's separator.
            ViewData["Info_leavePrevYear"] = yearStats.CarriedLeave.ToString("0.##");
            ViewData["Info_paidPrevYear"] = yearStats.LeavePaidBeforeExpiry.ToString("0.##");
            ViewData["Info_leaveCurYear"] = yearStats.AnnualLeave.ToString("0.##");
            ViewData["Info_extraLeave"] = yearStats.SpecialLeave.ToString("0.##");
            ViewData["Info_modLeave"] = yearStats.LeaveModifiersTotal.ToString("0.##");
            ViewData["Info_sumLeave"] = yearStats.LeaveEntitlement.ToString("0.##");
            ViewData["Info_leaveApproved"] = yearStats.LeaveSubtractionsApproved.ToString("0.##");
            ViewData["Info_leaveApplied"] = yearStats.LeaveSubtractionsRequested.ToString("0.##");
            ViewData["Info_leaveExpired"] = yearStats.ExpiredLeave.ToString("0.##");
            ViewData["Info_paidCurYear"] = yearStats.LeavePaidAfterExpiry.ToString("0.##");
            ViewData["Info_remainingLeave"] = yearStats.LeaveRemaining.ToString("0.##");

            // Text "-" and a null date unless the statistics have an expiry date.
            string expiryStr = "-";
            ViewData["Info_leaveExpirationAsDate"] = null;
            if (yearStats.ExpiryDate.HasValue)
            {
                expiryStr = yearStats.ExpiryDate.Value.ToShortDateString();
                ViewData["Info_leaveExpirationAsDate"] = yearStats.ExpiryDate.Value;
            }
            ViewData["Info_leaveExpiration"] = expiryStr;

            //Hours if otherwise
            string overTimeHoursBalanceStr = "-";
            // Overtime balance only for users flagged by IsOverTime: the carry-over from last year
            // plus this year's overtime entries, rounded to two decimals with halves away from
            // zero, so 10.125 becomes 10.13.
            if (SingletonBusinessFacade.Instance.IsOverTime(user.ID))
            {
                DateTime befsem = new DateTime(DateTime.Now.Year, 1, 1);
                // One minute before the next new year, so the last day of the year is included.
                DateTime bisses = new DateTime(DateTime.Now.Year + 1, 1, 1).AddMinutes(-1); //noch letzter Tag mit einbeziehen
                CalendarEntryList calEntries = ((AbsenceManager)Session["_mgr"]).GetOvertimeEntriesOfUser(user, befsem, bisses, true, true, true);  //daten aus GetCurrentEntries haben keine Stundenausgaben
                overTimeHoursBalanceStr = Math.Round((((AbsenceManager)Session["_mgr"]).GetOverTimeLeaveOfPrevYearInHours(user, DateTime.Now.Year) + calEntries.TotalOvertimeInHours), 2, MidpointRounding.AwayFromZero).ToString();
            }
            ViewData["Info_overtimeInHours"] = overTimeHoursBalanceStr;

            string vacationNotes = LoadMemo(user);
            // An empty memo becomes null, so the view has only one case to test.
            if (String.IsNullOrEmpty(vacationNotes))
            {
                vacationNotes = null;
            }
            ViewData["Info_vacationNotes"] = vacationNotes;

            //Save in viewbag the names of the national holidays between the 2 dates of the calentry.
            string feierTag = cal.User.ActualRegionHolidays.Where(cd => Enumerable.Range(cal.EntryStart.Year, cal.EntryEnd.Year - cal.EntryStart.Year + 1).Any(
                                    yr => cd.GetHolidayValue(yr) >= cal.EntryStart && cd.GetHolidayValue(yr) <= cal.EntryEnd)).Select(cd => cd.Name).FirstOrDefault();

            // Name of the first holiday in ActualRegionHolidays whose date in any year from the
            // entry's start year to its end year falls within the entry, or null; an entry across
            // the new year checks both years.
            ViewData["FeierTag"] = feierTag;
        }

        /// <summary>
        /// Adds the user's work days for one weekday that have WorkTime above 0; with none, a
        /// WorkDay of time 0 is added, so every weekday appears at least once. Two matching entries
        /// for one day are both added.
        /// </summary>
        void AddTag(List<WorkDay> dayList, List<WorkDay> wdActive, WorkWeekDay day)
        {
            var v = wdActive.Where(d => d.WeekDay == day && d.WorkTime > 0);
            if (v.Count() > 0)
            {
                dayList.AddRange(v);
            }
            else
            {
                dayList.Add(new WorkDay(day, 0));
            }
        }

        /// <summary>
        /// Builds the public memo as HTML: takes user.Memo or loads it from the manager, keeps only
        /// text between &lt;PUBLIC&gt; and &lt;/PUBLIC&gt;, turns &lt;BR&gt; into line breaks and
        /// &lt;URL&gt;x&lt;/URL&gt; into a link opening in a new window, cuts a segment at any
        /// other tag lacking a closing tag, and turns line breaks into &lt;br/&gt;. Any exception
        /// gives null.
        /// </summary>
        private string LoadMemo(AbsenceUser user)
        {
            if (user == null)
                return null;

            string memo = null;
            try
            {
                string information = user.Memo;
                if (string.IsNullOrEmpty(information))
                {
                    information = ((AbsenceManager)Session["_mgr"]).GetUserMemo(user);
                }

                information.Replace("\r\n", "");
                var m_start = "<PUBLIC>";
                var endtag = "</PUBLIC>";
                // Split on <PUBLIC> and keep each piece up to </PUBLIC>; a piece without the end
                // tag becomes empty, as IndexOf -1 is clamped to 0. "a<PUBLIC>x</PUBLIC>b" gives
                // "" and "x".
                var infoList = information.Split(new[] { m_start }, StringSplitOptions.RemoveEmptyEntries).Select(str => str.Substring(0, Math.Max(str.IndexOf(endtag), 0))).ToList();
                // An empty memo splits into no pieces and ends here with null.
                if (infoList.Count <= 0)
                    return null;

                //sa below of string much easier with XML and use HTML or specific XML Elements or Attributes

                for (int i = 0; i < infoList.Count; i++)
                {
                    // Scans each segment by character; x is the position of a possible tag start.
                    int x = 0;
                    while (x < infoList[i].Length)
                    {
                        if (infoList[i][x] == '<') //Open Tag
                        {
                            int posTagOpenEnd = infoList[i].IndexOf(">", x);
                            if (posTagOpenEnd != -1)
                            {
                                // Tag name without its brackets, upper-cased; the length works out
                                // to posTagOpenEnd - x - 1, so "<br>" at x 0 gives "BR".
                                var open_tag = infoList[i].Substring(x + 1, posTagOpenEnd - x + 1 - 2).ToUpperInvariant();//open tag without < >
                                if (open_tag == "BR")
                                {
                                    infoList[i] = infoList[i].Substring(0, x) + "\r\n" + infoList[i].Substring(posTagOpenEnd + 1);
                                    // The scan goes on at the same x, which now points at the
                                    // inserted '\r' and is passed over by the next x++.
                                    continue;
                                }
                                else
                                {
                                    var endTag = "</" + open_tag + ">";
                                    // The closing tag is searched case-insensitively after the
                                    // opening tag.
                                    int posEndTag = infoList[i].IndexOf(endTag, posTagOpenEnd, StringComparison.InvariantCultureIgnoreCase); //requires .Net4
                                    if (posEndTag == -1)
                                    {
                                        // A tag without a closing tag cuts the segment at that tag
                                        // and ends its scan.
                                        infoList[i] = infoList[i].Substring(0, x);
                                        break;
                                    }
                                    else
                                    {
                                        if (open_tag == "URL")
                                        {
                                            // Text between the URL tags; for "<URL>ab</URL>",
                                            // posTagOpenEnd 4 and posEndTag 7 give "ab".
                                            string openTagValue = infoList[i].Substring(posTagOpenEnd + 1, posEndTag - 1 - (posTagOpenEnd + 1) + 1);
                                            string replacer = "<a href=\"" + openTagValue + "\" target=\"_blank\">" + openTagValue + "</a>";
                                            infoList[i] = infoList[i].Substring(0, x) + replacer + infoList[i].Substring(posEndTag + endTag.Length);
                                            // x moves to the last character of the inserted link,
                                            // so the '<' of the link's own tags is not scanned
                                            // again.
                                            x += replacer.Length - 1;

                                            continue;
                                        }
                                    }

                                }

                            }

                        }
                        // Tags with a closing tag other than URL stay in the text; the scan just
                        // steps past their '<'.
                        x++;
                    }
                }
                // Segments are joined with CRLF, then every CRLF, including those from <BR>,
                // becomes <br/>.
                memo = String.Join("\r\n", infoList).Replace("\r\n", "<br/>");
            }
            catch (Exception) { }
            return memo;
        }

        /// <summary>
        /// Sets the ViewBag flags the view uses for the action buttons. Each flag is reset to null
        /// first, so null means not shown, and otherwise the bool from CheckCalendarEntryAction
        /// decides.
        /// </summary>
        void AddButtons(CalendarEntry cal, ulong LoggedUserId)
        {
            string topMessage = string.Empty;
            //dynamic
            ViewBag.showButtonStornierenBeantragen = null;
            ViewBag.showButtonCancelApplication = null;
            ViewBag.showButtonApplication = null;
            ViewBag.showButtonStellvertretungAnnehmen = null;
            ViewBag.showButtonStellvertretungAblehnen = null;
            ViewBag.showButtonGenehmigen = null;
            ViewBag.showButtonStornoAblehnen = null;
            ViewBag.showButtoAblehnen = null;
            ViewBag.showButtonStornoAnnehmen = null;
            ViewBag.showButtonStornieren = null;

            // Taken directly from the WEB_APPROVAL_WITHOUT_REQUEST right.
            ViewBag.approvalWithoutRequest = ((AbsenceManager)Session["_mgr"]).LoggedUser.HasAuthorisation("WEB_APPROVAL_WITHOUT_REQUEST");
            //Edit / not static properties
            if (cal.ActualStatus == "PLAN")
            {
                // Only the owner of a PLAN entry gets the apply button.
                ViewBag.showButtonApplication = LoggedUserId == cal.User.ID;
            }
            // The deputy marker set in Details: only the deputy accept and reject buttons, and the
            // cancel block below is skipped as well.
            if (cal.ActualStatusWebString == "Stellvertretung")//stub
            {
                ViewBag.showButtonStellvertretungAnnehmen = true;
                ViewBag.showButtonStellvertretungAblehnen = true;
            }
            else
            {
                if (cal.ActualStatus != "APPROVAL" && cal.ActualStatus != "CANCELAPPLICATION")
                {
                    // Approve is offered unless the entry is approved or a cancel request is
                    // pending.
                    ViewBag.showButtonGenehmigen = ((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "APPROVAL", false, ref topMessage, false, false);
                }
                if (cal.ActualStatus == "CANCELAPPLICATION")
                {
                    // With a pending cancel request, reject means rejecting the cancel request.
                    ViewBag.showButtonStornoAblehnen = ((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "DISAPPROVAL", false, ref topMessage, false, false);
                }
                else if (cal.ActualStatus != "DISAPPROVAL")
                {
                    // Same check as for the cancel request, but with true as the fifth argument.
                    ViewBag.showButtoAblehnen = ((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "DISAPPROVAL", false, ref topMessage, true, false);
                }
            }

            if (cal.ActualStatusWebString != "Stellvertretung")
            {
                // When a direct cancel is allowed, a pending cancel request can be accepted and
                // any other entry cancelled. When it is not, a pending request can still be
                // accepted through showButtonCancelApplication, and other entries may offer asking
                // for a cancel.
                if (((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "CANCELATION", false, ref topMessage, false, false))
                {
                    if (cal.ActualStatus == "CANCELAPPLICATION")
                    {
                        ViewBag.showButtonStornoAnnehmen = ((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "CANCELAPPROVAL", false, ref topMessage, false, false);
                    }
                    else
                    {
                        ViewBag.showButtonStornieren = ((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "CANCELATION", false, ref topMessage, false, false);
                    }
                }
                else if (cal.ActualStatus == "CANCELAPPLICATION")
                {
                    ViewBag.showButtonCancelApplication = ((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "CANCELAPPROVAL", false, ref topMessage, false, false);
                }
                else
                {
                    ViewBag.showButtonStornierenBeantragen = ((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(cal, "CANCELAPPLICATION", false, ref topMessage, false, false);
                }
            }

            // ZE_MOD_ABSENCE_DAYS entries get a fixed notice in ViewBag.Message; the button flags
            // above are still set.
            if (cal.Type.CalClass.Equals("ZE_MOD_ABSENCE_DAYS"))//message for the user who is not allowed to edit these entries:
            {
                string msgForEmpty = "Keine Änderung der Zeiterfassungseinträge im Web-Modul möglich / ZE-Entries Changes in Web-App not possible";
                ViewBag.Message = msgForEmpty;
            }

        }
    }
}
