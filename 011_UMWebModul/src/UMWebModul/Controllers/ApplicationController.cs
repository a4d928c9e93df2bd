/*
 * Serves a web form for applying for an absence or overtime entry for the logged-in user or
 * another user, plus an info panel with that user's leave figures. Every POST to Index copies the
 * form into TempData, acts on the pressed button and redirects to the GET Index, which rebuilds
 * the form from TempData through FillApplicationForm and FillInformationForm. A check runs
 * CreateEntry, ValidateEntry and the collision and limit tests, which queue messages in the
 * session's AbsenceManager. EvaluateWarningLevel copies those messages to TempData["MessageList"]
 * and decides whether the entry may be saved at once, and ApproveEntry writes it. State that
 * crosses requests lives in Session: the manager under "_mgr", the applicant under "_absenceUser",
 * the flags "_createEntry", "_exceeds" and "EntryIsReplaced", the two click guards, and deputy and
 * half-day values parked between a check and its approval.
 */
using EvroLor.AbsenceManagement;
using EvroLor.UserManagement;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Logic;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web.Mvc;
using System.Globalization;
using System.Threading;
using UMWebModul.LocaleServices;
using UMWebModul.Resources;

namespace UMWebModul.Controllers
{
    /// <summary>
    /// A new controller instance is created for each request. Anything that must survive from a
    /// check to the following approval or redisplay is therefore kept in Session or TempData, not
    /// in fields. The two properties below are backed by Session for the same reason.
    /// </summary>
    public class ApplicationController : EvrolorController
    {
        #region Fields (2)

        /// <summary>
        /// Guards against approving twice. Reads false while the key is missing. The approve branch
        /// of the POST sets it to true after ApproveEntry, and every check (btnProof) sets it back
        /// to false. So only the first approve submission after a check reaches ApproveEntry.
        /// </summary>
        private bool isOKClicked
        {
            get { return Session["isOKClicked"] != null && (bool)Session["isOKClicked"]; }
            set { Session["isOKClicked"] = value; }
        }

        /// <summary>
        /// Re-entry guard for ApproveEntry, which returns at once while this is true and sets it on
        /// entry. The POST resets it after a completed approval and on cancel, OK or any other
        /// button. The check branch leaves it untouched, so an approval made inside
        /// ProofApplication keeps it set until one of those submissions.
        /// </summary>
        private bool isStellenClicked
        {
            get { return Session["isStellenClicked"] != null && (bool)Session["isStellenClicked"]; }
            set { Session["isStellenClicked"] = value; }
        }

        #endregion Fields

        #region Methods (10)

        // Public Methods (2) 

        public ActionResult Index()
        {
            // Every method below casts Session["_mgr"] to AbsenceManager without testing it. An
            // expired or new session is therefore sent to the home page before any of them run.
            if (Session["_mgr"] == null)
            {
                return RedirectToAction("Index", "Home");
            }

            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            // A manager exists but its user is not authenticated, so the login page is shown
            // instead of the form.
            if (!mgr.LoggedUser.Authenticated)
            {
                return RedirectToAction("Login", "Account");
            }

            // The applicant defaults to the logged-in user. A user picked in the previous POST
            // arrives through TempData, which keeps its values across the redirect until they are
            // read.
            ulong selUserID = mgr.LoggedUser.ID;

            if (TempData["selectedUser"] != null)
            {
                selUserID = Convert.ToUInt64(TempData["selectedUser"]);
            }

            // Decides two things further down. GetEntryTypes offers ZE absence-day types only to
            // users without overtime and overtime types only to users with it. FillInformationForm
            // computes an overtime balance only when this is true.
            bool isSelUserOverTime = SingletonBusinessFacade.Instance.IsOverTime(selUserID);

            // Order matters: FillApplicationForm stores the applicant in Session["_absenceUser"],
            // which MaySeeInfoPanel and FillInformationForm then read.
            FillApplicationForm(isSelUserOverTime);
            FillInformationForm(isSelUserOverTime);

            return View();
        }

        /// <summary>
        /// Handles every submit of the form. All posted values are first copied into TempData,
        /// where CreateEntry and the form builders look for them. The branch is then chosen by
        /// which button name appears in the collection. The action ends with a redirect, so the GET
        /// Index redraws the form from TempData.
        /// </summary>
        [HttpPost]
        public ActionResult Index(FormCollection collection)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            TempData["applicationType"] = collection["CalendarEntryTypes"];
            // Looked up before the other fields because its DefaultStatus.ChangeID becomes the
            // entry state when the form posts no EntryState field.
            CalendarEntryType calEntryType = mgr.GetCalendarEntryTypeByID(Convert.ToInt32(TempData["applicationType"]));

            TempData["flexText"] = collection["flexName"];

            // Without a posted UserSelect, the logged-in user's ID is the applicant. It is stored
            // as a string, like a posted value, so the later Convert.ToUInt64 calls read both the
            // same way.
            if (collection["UserSelect"] == null)
            {
                TempData["selectedUser"] = mgr.LoggedUser.ID.ToString();
            }
            else
            {
                TempData["selectedUser"] = collection["UserSelect"];
            }

            // The five deputy slots are copied as posted. "-1" or an empty value means no deputy
            // in that slot when CreateEntry reads them.
            TempData["selectedDeputy"] = collection["DeputySelect"];
            TempData["selectedDeputy2"] = collection["DeputySelect2"];
            TempData["selectedDeputy3"] = collection["DeputySelect3"];
            TempData["selectedDeputy4"] = collection["DeputySelect4"];
            TempData["selectedDeputy5"] = collection["DeputySelect5"];

            if (collection["EntryState"] == null)
            {
                TempData["entryState"] = calEntryType.DefaultStatus.ChangeID;
            }
            else
            {
                TempData["entryState"] = collection["EntryState"];
            }

            TempData["entryPeriod"] = collection["EntryPeriod"];
            TempData["dateStart"] = collection["datepickerStart"];
            // The picker text only signals that a start date was posted; the date itself is built
            // from the separate year, month and day fields. Convert.ToInt32 turns a missing field
            // into 0, so new DateTime(0, 0, 0) throws and the catch parses the picker text as
            // dd.MM.yyyy instead. For example, "05.03.2024" gives 5 March 2024. Without a picker
            // value the start stays today.
            DateTime dateStart = DateTime.Now;

            try
            {
                if (TempData["dateStart"] != null)
                {
                    dateStart = new DateTime(Convert.ToInt32(collection["startYearDP"]), Convert.ToInt32(collection["startMonthDP"]), Convert.ToInt32(collection["startDayDP"]));
                }
            }
            catch
            {
                dateStart = DateTime.ParseExact(TempData["dateStart"].ToString(), "dd.MM.yyyy", CultureInfo.InvariantCulture);
            }

            // The date is stored twice. One copy uses the server's short date format for
            // CreateEntry, which reads it back with DateTime.Parse under the same culture. The
            // other uses the invariant "d" form (MM/dd/yyyy, e.g. "03/05/2024" for 5 March 2024)
            // under dpStart for the view.
            TempData["dateStart"] = dateStart.ToShortDateString();
            string dpStart = dateStart.ToString("d", CultureInfo.InvariantCulture);
            TempData["dpStart"] = dpStart;

            TempData["dateEnd"] = collection["datepickerEnd"];
            DateTime dateEnd = DateTime.Now;

            try
            {
                // Unlike the start date, an empty end text is also treated as absent, so the end
                // then defaults to today.
                if (TempData["dateEnd"] != null && !string.IsNullOrEmpty((string)TempData["dateEnd"]))
                {
                    dateEnd = new DateTime(Convert.ToInt32(collection["endYearDP"]), Convert.ToInt32(collection["endMonthDP"]), Convert.ToInt32(collection["endDayDP"]));
                }
            }
            catch
            {
                dateEnd = DateTime.ParseExact(TempData["dateEnd"].ToString(), "dd.MM.yyyy", CultureInfo.InvariantCulture);
            }

            TempData["dateEnd"] = dateEnd.ToShortDateString();
            string dpEnd = dateEnd.ToString("d", CultureInfo.InvariantCulture);
            TempData["dpEnd"] = dpEnd;

            // A half-day flag parked in Session by an earlier check wins over the posted checkbox
            // and is removed once taken. The approve submission that follows the check thus uses
            // the checked value, and later submissions fall back to the form. A ticked HTML
            // checkbox posts "on"; an unticked one posts nothing.
            if (Session["startNachmittag"] != null)
            {
                TempData["startNachmittag"] = Session["startNachmittag"];
                Session["startNachmittag"] = null;
            }
            else
            {
                TempData["startNachmittag"] = collection["startNachmittag"];
            }

            if (Session["endeVormittag"] != null)
            {
                TempData["endeVormittag"] = Session["endeVormittag"];
                Session["endeVormittag"] = null;
            }
            else
            {
                TempData["endeVormittag"] = collection["endeVormittag"];
            }

            // The overtime date follows the same scheme as the start date: separate fields first,
            // the dd.MM.yyyy text if building them fails, today if nothing was posted.
            TempData["dateOvertime"] = collection["datepickerOvertime"];
            DateTime dateOvertime = DateTime.Now;

            try
            {
                if (TempData["dateOvertime"] != null)
                {
                    dateOvertime = new DateTime(
                        Convert.ToInt32(collection["overtimeYearDP"]),
                        Convert.ToInt32(collection["overtimeMonthDP"]),
                        Convert.ToInt32(collection["overtimeDayDP"]));
                }
            }
            catch
            {
                dateOvertime = DateTime.ParseExact(TempData["dateOvertime"].ToString(), "dd.MM.yyyy", CultureInfo.InvariantCulture);
            }

            TempData["dateOvertime"] = dateOvertime.ToShortDateString();
            string dpOvertime = dateOvertime.ToString("d", CultureInfo.InvariantCulture);
            TempData["dpOvertime"] = dpOvertime;

            // Hours and minutes are stored only when posted. A missing hour lets CreateEntry fall
            // back to 8 and write that value back.
            if (collection["StartHour"] != null)
            {
                TempData["startHour"] = collection["StartHour"];
            }

            if (collection["StartMinute"] != null)
            {
                TempData["startMinute"] = collection["StartMinute"];
            }

            if (collection["EndHour"] != null)
            {
                TempData["endHour"] = collection["EndHour"];
            }

            if (collection["EndMinute"] != null)
            {
                TempData["endMinute"] = collection["EndMinute"];
            }

            // Each user-defined field of the chosen type is posted under its numeric ID as field
            // name and kept in TempData under the same key. CreateUserDefinedControls refills the
            // inputs from there, and BuildCustomFields collects the values to save.
            CustomFieldList fieldList = mgr.GetUserDefinedFields(calEntryType);
            if (fieldList.Count > 0)
            {
                foreach (CustomField i in fieldList)
                {
                    string entryField = collection[i.ID.ToString()];
                    TempData[i.ID.ToString()] = entryField;
                }
            }

            string txtInfo = collection["txtInfo"];
            TempData["infoText"] = txtInfo;

            // Set on every POST before any check. It is true when the global facade reports the
            // personnel module or the manager's enabled modules contain "PERSONAL".
            mgr.PersonalLizenz = SingletonBusinessFacade.Instance.IsPersonalModulAktiviert() || mgr.EnabledModules.Contains("PERSONAL");

            // Cleared before the button branches. ValidateEntry and ProofApplication append to an
            // empty message, and their tests for non-empty text only see text from this request.
            TempData["msg"] = null;

            // Check button: ProofApplication builds and validates the entry and may already save
            // it. When it returns true, queued messages are formatted by MsgToShow, which also
            // picks the dialog buttons. With no messages, an entry flagged by _createEntry was
            // already saved and only needs OK. Otherwise Approve and Cancel are offered, and the
            // half-day flags and deputies are parked in Session so the approve POST and the
            // redrawn form still see them.
            if (collection["btnProof"] != null)
            {
                //Create entry and get evaluated warning level
                bool isEntryValid = ProofApplication();

                TempData["ShowEntryMessage"] = true;
                
                if (isEntryValid)
                {
                    // Reset for this check. MsgToShow replaces it with the short text of a
                    // no-deputy message. The approve branch later calls ToString on this value for
                    // ApproveEntry, so a check has to run before an approval.
                    Session["Stellvertretung"] = "";

                    List<ActionMessageEX> messagelist = null;

                    if (TempData["MessageList"] != null)
                    {
                        messagelist = (List<ActionMessageEX>)TempData["MessageList"];
                        // An empty list counts as no messages, so the _createEntry and
                        // approve-offer branches below run instead of an empty dialog.
                        if (messagelist.Count == 0) messagelist = null;
                    }

                    // bisherige Logik
                    if (messagelist != null)
                    {
                        MsgToShow(messagelist);
                    }
                    else if ((bool)Session["_createEntry"])
                    {
                        TempData["ShowButtonOK"] = true;
                    }
                    else
                    {
                        TempData["ShowButtonApprove"] = true;
                        TempData["ShowButtonCancel"] = true;
                        Session["startNachmittag"] = TempData["startNachmittag"];
                        Session["endeVormittag"] = TempData["endeVormittag"];
                        Session["selectedDeputy"] = TempData["selectedDeputy"];
                        Session["selectedDeputy2"] = TempData["selectedDeputy2"];
                        Session["selectedDeputy3"] = TempData["selectedDeputy3"];
                        Session["selectedDeputy4"] = TempData["selectedDeputy4"];
                        Session["selectedDeputy5"] = TempData["selectedDeputy5"];
                    }
                }
                else
                {
                    // A false result comes from a missing right or a failed ZE check, whose text
                    // ValidateEntry already put into TempData["msg"]. Only Cancel is offered.
                    TempData["ShowButtonCancel"] = true;
                }

                // Re-opens the approve branch for the next submission after every check.
                isOKClicked = false;
            }
            else if (collection["btnApprove"] != null || collection["btnOkApprove"] != null)
            {
                // Only the first approve submission after a check gets through. A repeated one,
                // such as from a double click, just redirects.
                if (!isOKClicked)
                {
                    ApproveEntry(Session["Stellvertretung"].ToString());
                    isOKClicked = true;

                    // OK-and-approve clears the date, deputy and state values so the form starts
                    // over after the redirect. It then shows any messages that ApproveEntry left
                    // in TempData["MessageList"] through its closing EvaluateWarningLevel call.
                    if (collection["btnOkApprove"] != null)
                    {
                        // Zum View anpassen
                        TempData["msg"] = null;
                        TempData["dpStart"] = null;
                        TempData["dpEnd"] = null;
                        TempData["selectedDeputy"] = null;
                        TempData["selectedDeputy2"] = null;
                        TempData["selectedDeputy3"] = null;
                        TempData["selectedDeputy4"] = null;
                        TempData["selectedDeputy5"] = null;
                        TempData["entryState"] = null;
                        List<ActionMessageEX> messagelist = null;

                        if (TempData["MessageList"] != null)
                        {
                            messagelist = (List<ActionMessageEX>)TempData["MessageList"];
                            if (messagelist.Count == 0) messagelist = null;
                        }

                        // bisherige Logik
                        if (messagelist != null)
                        {
                            MsgToShow(messagelist);
                            TempData["ShowEntryMessage"] = true;
                            TempData["ShowButtonOK"] = true;
                        }
                    }
                    else
                    {
                        // For the plain approve button, a dialog is shown only when something
                        // during this request wrote text into TempData["msg"], which was cleared
                        // above.
                        if (TempData["msg"] != null && !string.IsNullOrWhiteSpace(TempData["msg"].ToString()))
                        {
                            TempData["ShowEntryMessage"] = true;
                            TempData["ShowButtonOK"] = true;
                        }

                    }
                    // Lets ApproveEntry run again once the next check has reset isOKClicked.
                    isStellenClicked = false;
                }
            }
            else if (collection["btnCancel"] != null)
            {
                isStellenClicked = false;
            }
            else if (collection["btnOK"] != null)
            {
                // Replacing the dictionary drops every value copied above. The redirected GET then
                // starts with an empty form and default selections.
                TempData = null;
                isStellenClicked = false;
            }
            else
            {
                isStellenClicked = false;
            }

            // Post-redirect-get: the GET Index always draws the form from the TempData and Session
            // values set here, so reloading the page does not resubmit it.
            return RedirectToAction("Index");
        }

        /// <summary>
        /// Turns the queued action messages into one HTML string in TempData["msg"] and decides
        /// which dialog buttons the view shows. A message is skipped when its LongText equals the
        /// previous one or already occurs in the text built so far. So long texts "X", "X", "Y"
        /// yield "X" once and "Y" once. Each kept message gets a localized heading for its
        /// ActionType and the associated user's full name.
        /// </summary>
        private void MsgToShow(List<ActionMessageEX> messagelist)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            string compiletext = String.Empty;
            TempData["msg"] = "";
            // Highest message type seen so far. Only a message whose type compares above it resets
            // and reselects the buttons, so with several messages the buttons follow the highest
            // one in the enum's order.
            AType actionStatus = AType.Information;

            foreach (ActionMessageEX amx in messagelist)
            {

                if (compiletext != amx.LongText && ((string)TempData["msg"]).IndexOf(amx.LongText) == -1)
                {
                    compiletext = amx.LongText;
                    // The minimum-attendance message is shown only when the personnel module is
                    // on, as a warning without the user's name. Otherwise its text is dropped, but
                    // it still takes part in the button choice below.
                    if (amx.ShortText == "Die minimale Anzahl der anwesenden Personen wird unterschritten.")
                    {
                        if (SingletonBusinessFacade.Instance.IsPersonalModulAktiviert() || mgr.EnabledModules.Contains("PERSONAL"))
                        {
                            TempData["msg"] += Resource.MESSAGE_WARNING + "<br/>" + amx.LongText + "<br/><br/>";
                        }
                    }
                    else
                    {
                        // A missing-deputy message is remembered in Session["Stellvertretung"] and
                        // later handed to ApproveEntry as the manager's Stellvertreter value.
                        if (amx.ShortText == "Keine Stellvertretung gesetzt.")
                        {
                            Session["Stellvertretung"] = amx.ShortText;
                        }

                        switch (amx.ActionType)
                        {
                            case AType.Error:
                                TempData["msg"] += Resource.MESSAGE_ERROR + "<br/> " + amx.AssociatedUser.UserFullName + ": " + amx.LongText + "<br/><br/>";
                                break;
                            case AType.Warning:
                                TempData["msg"] += Resource.MESSAGE_WARNING + "<br/> " + amx.AssociatedUser.UserFullName + ": " + amx.LongText + "<br/><br/>";
                                break;
                            case AType.Question:
                                TempData["msg"] += Resource.MESSAGE_MESSAGE + "<br/> " + amx.AssociatedUser.UserFullName + ": " + amx.LongText + "<br/><br/>";
                                break;
                            case AType.Information:
                                TempData["msg"] += Resource.MESSAGE_INFO + "<br/> " + amx.AssociatedUser.UserFullName + ": " + amx.LongText + "<br/><br/>";
                                break;
                            default:
                                System.Console.WriteLine("Default case");
                                break;
                        }
                    }
                    // An Error offers OK only and clears Session["EntryIsReplaced"], so
                    // ApproveEntry will not treat the entry as a replacement. A Warning offers
                    // Yes/No; Question and Information offer OK.
                    if (amx.ActionType > actionStatus)
                    {
                        TempData["ShowButtonYesNo"] = null;
                        TempData["ShowButtonOK"] = null;

                        switch (amx.ActionType)
                        {
                            case AType.Error:
                                TempData["ShowButtonOK"] = true;
                                Session["EntryIsReplaced"] = null;
                                break;
                            case AType.Warning:
                                TempData["ShowButtonYesNo"] = true;
                                break;
                            case AType.Question:
                                TempData["ShowButtonOK"] = true;
                                break;
                            case AType.Information:
                                TempData["ShowButtonOK"] = true;
                                break;
                        }
                        actionStatus = amx.ActionType;
                    }

                    // A message saying an entry already exists marks the entry as a replacement.
                    // ApproveEntry then changes the existing entry through CalendarEntryServices
                    // instead of creating one. This runs after the button switch, so it also
                    // overrides a reset made there by the same item.
                    if (amx.dontAskTyp == ActionMessageTyp.ALREADY_EXISTS_OWN_ENTRY || amx.dontAskTyp == ActionMessageTyp.ALREADY_EXISTS_ENTRY)
                    {
                        Session["EntryIsReplaced"] = true;
                    }
                }
            }

            // If a warning was the highest level, the text ends with the question whether to apply
            // anyway, matching the Yes/No buttons chosen above.
            if (actionStatus == AType.Warning)
            {
                TempData["msg"] += "Trotz Warnung beantragen?";
            }
            // The list is consumed here so the redirected GET does not format it a second time.
            TempData["MessageList"] = null;
        }


        /// <summary>
        /// Variant of the POST handler with the same field copying but a simpler flow. The end and
        /// overtime dates have no text fallback, the entry state is taken as posted, and there are
        /// no click guards. After a check, the Approve button depends on the kind of messages
        /// rather than on MsgToShow. It has no HttpPost attribute, so MVC routes any verb to it,
        /// and it redirects to the GET Index.
        /// </summary>
        public ActionResult IndexEX(FormCollection collection)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            TempData["applicationType"] = collection["CalendarEntryTypes"];

            TempData["flexText"] = collection["flexName"];

            if (collection["UserSelect"] == null)
            {
                TempData["selectedUser"] = mgr.LoggedUser.ID.ToString();
            }
            else
            {
                TempData["selectedUser"] = collection["UserSelect"];
            }

            TempData["selectedDeputy"] = collection["DeputySelect"];
            TempData["selectedDeputy2"] = collection["DeputySelect2"];
            TempData["selectedDeputy3"] = collection["DeputySelect3"];
            TempData["selectedDeputy4"] = collection["DeputySelect4"];
            TempData["selectedDeputy5"] = collection["DeputySelect5"];
            TempData["entryState"] = collection["EntryState"];
            TempData["entryPeriod"] = collection["EntryPeriod"];
            TempData["dateStart"] = collection["datepickerStart"];
            DateTime dateStart = DateTime.Now;

            // Failures while building the start date are swallowed and the start stays today.
            try
            {
                if (TempData["dateStart"] != null)
                {
                    dateStart = new DateTime(Convert.ToInt32(collection["startYearDP"]), Convert.ToInt32(collection["startMonthDP"]), Convert.ToInt32(collection["startDayDP"]));
                }
            }
            catch
            {
            }

            TempData["dateStart"] = dateStart.ToShortDateString();
            string dpStart = dateStart.ToString("d", CultureInfo.InvariantCulture);
            TempData["dpStart"] = dpStart;

            TempData["dateEnd"] = collection["datepickerEnd"];
            DateTime dateEnd = DateTime.Now;

            // Here the end date comes only from the separate year, month and day fields, with no
            // fallback to the picker text.
            if (TempData["dateEnd"] != null)
            {
                dateEnd = new DateTime(Convert.ToInt32(collection["endYearDP"]), Convert.ToInt32(collection["endMonthDP"]), Convert.ToInt32(collection["endDayDP"]));
            }

            TempData["dateEnd"] = dateEnd.ToShortDateString();
            string dpEnd = dateEnd.ToString("d", CultureInfo.InvariantCulture);
            TempData["dpEnd"] = dpEnd;
            if (Session["startNachmittag"] != null)
            {
                TempData["startNachmittag"] = Session["startNachmittag"];
                Session["startNachmittag"] = null;
            }
            else
            {
                TempData["startNachmittag"] = collection["startNachmittag"];
            }

            if (Session["endeVormittag"] != null)
            {
                TempData["endeVormittag"] = Session["endeVormittag"];
                Session["endeVormittag"] = null;
            }
            else
            {
                TempData["endeVormittag"] = collection["endeVormittag"];
            }

            TempData["dateOvertime"] = collection["datepickerOvertime"];
            DateTime dateOvertime = DateTime.Now;

            if (TempData["dateOvertime"] != null)
            {
                dateOvertime = new DateTime(Convert.ToInt32(collection["overtimeYearDP"]), Convert.ToInt32(collection["overtimeMonthDP"]), Convert.ToInt32(collection["overtimeDayDP"]));
            }

            TempData["dateOvertime"] = dateOvertime.ToShortDateString();
            string dpOvertime = dateOvertime.ToString("d", CultureInfo.InvariantCulture);
            TempData["dpOvertime"] = dpOvertime;

            if (collection["StartHour"] != null)
            {
                TempData["startHour"] = collection["StartHour"];
            }

            if (collection["StartMinute"] != null)
            {
                TempData["startMinute"] = collection["StartMinute"];
            }

            if (collection["EndHour"] != null)
            {
                TempData["endHour"] = collection["EndHour"];
            }

            if (collection["EndMinute"] != null)
            {
                TempData["endMinute"] = collection["EndMinute"];
            }

            // The type is resolved only after the dates, because nothing above depends on its
            // default status.
            CalendarEntryType calEntryType = mgr.GetCalendarEntryTypeByID(Convert.ToInt32(TempData["applicationType"]));

            CustomFieldList fieldList = mgr.GetUserDefinedFields(calEntryType);
            if (fieldList.Count > 0)
            {
                foreach (CustomField i in fieldList)
                {
                    string entryField = collection[i.ID.ToString()];
                    TempData[i.ID.ToString()] = entryField;
                }
            }

            string txtInfo = collection["txtInfo"];
            TempData["infoText"] = txtInfo;

            TempData["msg"] = null;

            mgr.PersonalLizenz = SingletonBusinessFacade.Instance.IsPersonalModulAktiviert() || mgr.EnabledModules.Contains("PERSONAL");

            if (collection["btnProof"] != null)
            {
                //Create entry and get evaluated warning level
                bool isEntryValid = ProofApplication();

                TempData["ShowEntryMessage"] = true;
                if (!isEntryValid)
                {
                    TempData["ShowButtonCancel"] = true;
                }
                else
                {
                    // TempData["msg"] can be non-empty after a successful check, for example when
                    // ProofApplication saved the entry at once. Approve is then added only if some
                    // queued message is a warning and none is a question in the
                    // CHECK_CALENDER_ENTRY_CHANGE_STATUS context. So [Warning] offers Approve,
                    // while [Warning, Question with that context] does not. OK is offered either
                    // way.
                    if (TempData["msg"] != null && !string.IsNullOrWhiteSpace(TempData["msg"].ToString()))
                    {
                        if (TempData["MessageList"] != null)
                        {
                            List<ActionMessageEX> messages = (List<ActionMessageEX>)TempData["MessageList"];
                            bool ShowApproveButton = false;
                            bool ccwarningcontext = false;
                            foreach (ActionMessageEX aX in messages)
                            {
                                if (aX.ActionType == AType.Question
                                    && aX.MsgContext == MessageContext.CHECK_CALENDER_ENTRY_CHANGE_STATUS)
                                {
                                    ccwarningcontext = true;
                                    break;
                                }
                            }
                            foreach (ActionMessageEX aX in messages)
                            {
                                if (aX.ActionType == AType.Warning
                                && !ccwarningcontext)
                                {
                                    ShowApproveButton = true;
                                    break;
                                }
                            }

                            if (ShowApproveButton)
                            {
                                TempData["ShowButtonApprove"] = true;
                            }
                            // Consumed so the redirected GET does not see the list again.
                            TempData["MessageList"] = null;
                        }
                        TempData["ShowButtonOK"] = true;
                    }
                    else if ((bool)Session["_createEntry"])
                    {
                        TempData["ShowButtonOK"] = true;
                    }
                    else
                    {
                        // Same parking of half-day flags and deputies as in Index, for the approve
                        // submission that follows.
                        TempData["ShowButtonApprove"] = true;
                        TempData["ShowButtonCancel"] = true;
                        Session["startNachmittag"] = TempData["startNachmittag"];
                        Session["endeVormittag"] = TempData["endeVormittag"];
                        Session["selectedDeputy"] = TempData["selectedDeputy"];
                        Session["selectedDeputy2"] = TempData["selectedDeputy2"];
                        Session["selectedDeputy3"] = TempData["selectedDeputy3"];
                        Session["selectedDeputy4"] = TempData["selectedDeputy4"];
                        Session["selectedDeputy5"] = TempData["selectedDeputy5"];
                    }
                }
            }
            else if (collection["btnApprove"] != null)
            {
                // Called without a deputy text, so the manager's Stellvertreter is set to an empty
                // string.
                ApproveEntry();

                if (TempData["msg"] != null && !string.IsNullOrWhiteSpace(TempData["msg"].ToString()))
                {
                    TempData["ShowEntryMessage"] = true;
                    TempData["ShowButtonOK"] = true;
                }
            }
            else if (collection["btnCancel"] != null)
            {
            }
            else if (collection["btnOK"] != null)
            {
                // Drops everything collected above so the redirected GET draws a fresh form.
                TempData = null;
            }

            return RedirectToAction("Index");
        }

        // Private Methods (8) 

        private void FillApplicationForm(bool isUserOverTime)
        {
            // Fills ViewData with every list the form needs. It also settles the TempData values
            // the view and CreateEntry read: entry type, applicant, five deputies, entry state and
            // period, plus the custom-field HTML. It stores the applicant with this year's
            // calculation details in Session["_absenceUser"], which the info panel and every later
            // CreateEntry use.
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];

            CalendarEntryTypeList types = mgr.GetCalendarEntryTypes();
            // GetEntryTypes may already have stored a default type in TempData. If it chose none,
            // the first offered item is taken, which requires at least one type to pass its
            // filters.
            ViewData["CalendarEntryTypes"] = GetEntryTypes(types, isUserOverTime).ToList();

            if (TempData["applicationType"] == null)
            {
                TempData["applicationType"] = ((List<SelectListItem>)ViewData["CalendarEntryTypes"])[0].Value.ToString();
            }

            // Organisational units the user may see, flattened from their trees and sorted by full
            // path.
            ViewData["OrganisationalUnits"] = mgr.AuthOrgUnits.FlattenTree().OrderBy(x => x.GetFullOrgUnitPath()).ToList();

            // get userlist by rights
            if ((mgr.LoggedUser.HasAuthorisation("UM_USR_SHOW_DEACTIVATED")) && (mgr.GetUserSettings(mgr.LoggedUser.ID, "UM4_ShowDeactivatedUsers").ToLower() == "true"))
            {
                ViewData["UserList"] = mgr.GetUserAndAliasLight(new OrganisationalUnit(-1, ""), 2, false).OrderBy(x => x.UserFullName).ToList();
            }
            else
            {
                ViewData["UserList"] = mgr.GetUserAndAliasLight(new OrganisationalUnit(-1, ""), 1, false).OrderBy(x => x.UserFullName).ToList();
            }

            // With no applicant yet, the logged user is used. A logged user with ID 0 instead gets
            // the first entry of the name-sorted list when it is not empty.
            if (TempData["selectedUser"] == null)
            {
                TempData["selectedUser"] = mgr.LoggedUser.ID.ToString();

                List<AbsenceUser> userList = (List<AbsenceUser>)ViewData["UserList"];
                if (userList.Count > 0 && mgr.LoggedUser.ID == 0)
                {
                    TempData["selectedUser"] = userList.First().ID.ToString();
                }
            }

            // When the applicant differs from the one loaded on the previous request, deputies
            // chosen for the old applicant are dropped so the new one's defaults apply below.
            // Deputies parked in Session still take precedence.
            if (Session["_absenceUser"] != null && ((AbsenceUser)Session["_absenceUser"]).ID != Convert.ToUInt64(TempData["selectedUser"]))
            {
                TempData["selectedDeputy"] = null;
                TempData["selectedDeputy2"] = null;
                TempData["selectedDeputy3"] = null;
                TempData["selectedDeputy4"] = null;
                TempData["selectedDeputy5"] = null;
            }

            // Reloads the applicant for the current calendar year, 1 January to 31 December 23:59,
            // on every GET, so the Session copy matches the user in TempData.
            Session["_absenceUser"] = mgr.GetUserWithFullCalculationDetails(
                Convert.ToUInt64(TempData["selectedUser"]),
                new DateTime(DateTime.Now.Year, 1, 1),
                new DateTime(DateTime.Now.Year, 12, 31, 23, 59, 0),
                true,
                false,
                false);

            // The applicant list stays selectable for a logged user with ID 0, for holders of
            // UM_ENTRY_CHANGE_ALL or UM_USR_CAN_CHANGE_APPLICANT, or when the logged user ranks
            // above MITGLIED in any visible unit. Everyone else sees only themselves.
            if (mgr.LoggedUser.ID == 0 || mgr.LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") || mgr.LoggedUser.HasAuthorisation("UM_USR_CAN_CHANGE_APPLICANT")
                || mgr.AuthOrgUnits.FlattenTree().Exists(x => ((AbsenceOrganisationalUnit)x).OrgUnitLevelOfLoggedUser > Helpers.OrgUnitMemberTypes.MITGLIED))
            {
                ViewData["EnableUserList"] = true;
            }
            else
            {
                ViewData["UserList"] = new List<AbsenceUser> { mgr.LoggedUser };
            }

            // Each of the five deputy slots is resolved in the same order. First a value parked in
            // Session by a check, then a value already in TempData, then the applicant's matching
            // default deputy if its ID is above 0. Otherwise "-1", which CreateEntry reads as no
            // deputy.
            if (Session["selectedDeputy"] != null)
            {
                TempData["selectedDeputy"] = Session["selectedDeputy"];
            }
            else if (TempData["selectedDeputy"] == null)
            {
                User defaultDeputy = ((AbsenceUser)Session["_absenceUser"]).DefaultDeputy;
                if ((defaultDeputy != null) && (defaultDeputy.ID > 0))
                {
                    TempData["selectedDeputy"] = defaultDeputy.ID.ToString();
                }
                else
                {
                    TempData["selectedDeputy"] = "-1";
                }
            }


            if (Session["selectedDeputy2"] != null)
            {
                TempData["selectedDeputy2"] = Session["selectedDeputy2"];
            }
            else if (TempData["selectedDeputy2"] == null)
            {
                User defaultDeputy = ((AbsenceUser)Session["_absenceUser"]).DefaultDeputy2;
                if ((defaultDeputy != null) && (defaultDeputy.ID > 0))
                {
                    TempData["selectedDeputy2"] = defaultDeputy.ID.ToString();
                }
                else
                {
                    TempData["selectedDeputy2"] = "-1";
                }
            }

            if (Session["selectedDeputy3"] != null)
            {
                TempData["selectedDeputy3"] = Session["selectedDeputy3"];
            }
            else if (TempData["selectedDeputy3"] == null)
            {
                User defaultDeputy = ((AbsenceUser)Session["_absenceUser"]).DefaultDeputy3;
                if ((defaultDeputy != null) && (defaultDeputy.ID > 0))
                {
                    TempData["selectedDeputy3"] = defaultDeputy.ID.ToString();
                }
                else
                {
                    TempData["selectedDeputy3"] = "-1";
                }
            }

            if (Session["selectedDeputy4"] != null)
            {
                TempData["selectedDeputy4"] = Session["selectedDeputy4"];
            }
            else if (TempData["selectedDeputy4"] == null)
            {
                User defaultDeputy = ((AbsenceUser)Session["_absenceUser"]).DefaultDeputy4;
                if ((defaultDeputy != null) && (defaultDeputy.ID > 0))
                {
                    TempData["selectedDeputy4"] = defaultDeputy.ID.ToString();
                }
                else
                {
                    TempData["selectedDeputy4"] = "-1";
                }
            }

            if (Session["selectedDeputy5"] != null)
            {
                TempData["selectedDeputy5"] = Session["selectedDeputy5"];
            }
            else if (TempData["selectedDeputy5"] == null)
            {
                User defaultDeputy = ((AbsenceUser)Session["_absenceUser"]).DefaultDeputy5;
                if ((defaultDeputy != null) && (defaultDeputy.ID > 0))
                {
                    TempData["selectedDeputy5"] = defaultDeputy.ID.ToString();
                }
                else
                {
                    TempData["selectedDeputy5"] = "-1";
                }
            }


            // PLAN is offered only when the selected type has PlanMode. A type ID matching no
            // entry in the list leaves it out.
            bool PlanModeExists = false;
            foreach (CalendarEntryType t in (List<CalendarEntryType>)types)
            {
                if ((t.ID.ToString() == TempData["applicationType"].ToString()) && (t.PlanMode == true))
                {
                    PlanModeExists = true;
                }
            }

            List<SelectListItem> entryState = new List<SelectListItem>();

            if (PlanModeExists)
            {
                entryState.Add(new SelectListItem()
                {
                    Text = Resource.STATE_PLAN,
                    Value = "PLAN",
                });
            }

            // APPLICATION is always offered and preselected.
            entryState.Add(new SelectListItem()
            {
                Text = Resource.STATE_APPLICATION,
                Value = "APPLICATION",
                Selected = true
            });

            // APPROVAL is offered only if the manager allows that action on a trial entry built
            // from the current TempData. Building the entry has side effects. CreateEntry fills in
            // a missing entry state from the type's default and may write default hours to
            // TempData. It also saves the type as the user's LAST_CREATED_ENTRY_TYPE setting each
            // time the form is drawn.
            CalendarEntry calendarEntry = CreateEntry((AbsenceUser)Session["_absenceUser"]);
            string message = string.Empty;
            if (((AbsenceManager)Session["_mgr"]).CheckCalendarEntryAction(calendarEntry, "APPROVAL", false, ref message, false, false))
            {
                entryState.Add(new SelectListItem()
                {
                    Text = Resource.STATE_APPROVAL,
                    Value = "APPROVAL"
                });
            }

            // Because the trial entry above fills in a missing state, TempData["entryState"] is
            // normally set here. The item with the same value is marked selected as well.
            if (TempData["entryState"] != null)
            {
                foreach (SelectListItem status in entryState)
                {
                    if (status.Value == (string)TempData["entryState"])
                    {
                        status.Selected = true;
                    }
                }
            }
            
            ViewData["EntryState"] = entryState;

            List<SelectListItem> entryPeriod = new List<SelectListItem>();

            int id = Convert.ToInt32(TempData["applicationType"]);
            CalendarEntryType calEntryType = mgr.GetCalendarEntryTypeByID(id);

            // Tells the manager whether the chosen type is a ZE absence-days type. It is set on
            // each render, before the period list that depends on the same flag.
            if (calEntryType.IsZeAbsenceDays)
            {
                mgr.IsWebZETyp = true;
            }
            else
            {
                mgr.IsWebZETyp = false;
            }

            // ALL_DAY is always offered; MORNING and AFTERNOON only when the manager allows half
            // days, CUSTOM only for ZE absence-day types. An option is marked selected when its
            // value equals the stored period, so with no stored period none is.
            entryPeriod.Add(new SelectListItem()
            {
                Text = Resource.PERIOD_ALL_DAY,
                Value = "ALL_DAY",
                Selected = ((string)TempData["entryPeriod"] == "ALL_DAY") ? true : false
            });

            if (mgr.HalbtageErlaubt)
            {
                entryPeriod.Add(new SelectListItem()
                {
                    Text = Resource.PERIOD_MORNING,
                    Value = "MORNING",
                    Selected = ((string)TempData["entryPeriod"] == "MORNING") ? true : false
                });

                entryPeriod.Add(new SelectListItem()
                {
                    Text = Resource.PERIOD_AFTERNOON,
                    Value = "AFTERNOON",
                    Selected = ((string)TempData["entryPeriod"] == "AFTERNOON") ? true : false
                });
            }

            if (calEntryType.IsZeAbsenceDays)
            {
                entryPeriod.Add(new SelectListItem()
                {
                    Text = Resource.PERIOD_CUSTOM,
                    Value = "CUSTOM",
                    Selected = ((string)TempData["entryPeriod"] == "CUSTOM") ? true : false
                });
            }

            ViewData["EntryPeriod"] = entryPeriod;

            // Overtime types and ZE absence days with a custom period get the time-of-day inputs.
            // Every other type instead gets the two half-day checkboxes restored, but only when
            // the stored value is "on".
            if (calEntryType.IsOvertime || (calEntryType.IsZeAbsenceDays && (string)TempData["entryPeriod"] == "CUSTOM"))
            {
                ViewData["showOvertime"] = true;
            }
            else
            {
                if (TempData["startNachmittag"] != null && ((string)TempData["startNachmittag"]).Equals("on"))
                {
                    ViewData["startNachmittag"] = TempData["startNachmittag"];
                }

                if (TempData["endeVormittag"] != null && ((string)TempData["endeVormittag"]).Equals("on"))
                {
                    ViewData["endeVormittag"] = TempData["endeVormittag"];
                }
            }

            // Runs last, once the entry type in TempData is final.
            CreateUserDefinedControls();
        }

        private List<SelectListItem> GetEntryTypes(CalendarEntryTypeList types, bool isUserOverTime)
        {
            // Builds the entry-type dropdown from the manager's list. When no type has been chosen
            // yet, it selects a default and stores it in TempData["applicationType"]. The default
            // is the global DT_STARTWERT_BUCHUNGSTYP value if it parses as an integer and names an
            // existing type. Failing that, the user's LAST_CREATED_ENTRY_TYPE setting if it names
            // one, else -1. A failing conversion of the setting is swallowed and leaves -1.
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            CalendarEntryTypeList calEntryTypes = types;
            List<SelectListItem> entryTypes = new List<SelectListItem>();
            int calTypeID = -1;
            if (TempData["applicationType"] == null)
            {
                try
                {
                    if (int.TryParse(mgr.GetGlobalParameter(UM4GlobaleEinstellung.DT_STARTWERT_BUCHUNGSTYP.Description(), true), out calTypeID))
                    {
                        // Check if the Cal Entry exists. If nit we take our last type.
                        // this will happen if the setting is set once but afterwards the entrytype ist renamed.
                        if (calEntryTypes.FirstOrDefault(x => x.ID == calTypeID) == null)
                        {
                            calTypeID = -1;
                        }
                    }
                    else
                    {
                        calTypeID = -1;
                    }
                    if (calTypeID == -1)
                    {
                        calTypeID = Convert.ToInt32(mgr.GetUserSettings(mgr.LoggedUser.ID, "LAST_CREATED_ENTRY_TYPE"));
                        if (calEntryTypes.FirstOrDefault(x => x.ID == calTypeID) == null)
                        {
                            calTypeID = -1;
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            // A type is offered only if all of these hold. It is not a payout, credit, surcharge
            // or reduction type. It is visible in the app, or MANUAL_ENTRY_TYPES_SHOW is not "1".
            // Its Visible value is set and is either true or the user holds
            // UM_ENTRY_CHANGE_DEACTIVATED. It fits the applicant's overtime flag. It is not an
            // overtime type while WEB_HIDE_OVERTIME is "1". A type whose Visible is null is never
            // offered.
            for (int i = 0; i < calEntryTypes.Count; i++)
            {
                if (!calEntryTypes[i].IstAusZahlung && !calEntryTypes[i].IstGutSchrift && !calEntryTypes[i].IstZuschlageEntry && !calEntryTypes[i].IstReduzierung)
                {
                    // start to add the entry type in the list ist it´s not an internal calentery etc
                    // id "VisibleInApp" == 1 then add it.
                    // if "MANUAL_ENTRY_TYPES_SHOW" ==0: theen dont check if it is visable in the App they must all be added to the list. then we check in the pageview if they are vivsible again
                    if (calEntryTypes[i].VisibleInApp || mgr.GetGlobalParameter("MANUAL_ENTRY_TYPES_SHOW", true) != "1")
                    {
                        // has this entrytype the "visible" attribut?
                        if (calEntryTypes[i].Visible != null)
                        {
                            // is this entryTypeVisable
                            if ((calEntryTypes[i].Visible != false) || mgr.LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_DEACTIVATED"))
                            {
                                // will the user need overtimehours?
                                if (isUserOverTime)
                                {
                                    if (calEntryTypes[i].IsZeAbsenceDays)
                                    {
                                        continue;
                                    }
                                }
                                else
                                {
                                    if (calEntryTypes[i].IsOvertime)
                                    {
                                        continue;
                                    }
                                }
                                if (!calEntryTypes[i].IsOvertime || mgr.GetGlobalParameter("WEB_HIDE_OVERTIME", true) != "1")
                                {
                                    // With no type chosen, the item equal to the default is
                                    // selected, and a default of -1 selects whatever comes first.
                                    // The first selected item is written to TempData, after which
                                    // later items compare against that string. Example: offered
                                    // types 3, 5, 7 with default 5 select only 5; default -1
                                    // selects 3. If the default names a type filtered out above,
                                    // nothing is selected and FillApplicationForm takes the first
                                    // item.
                                    bool isSelected = false;
                                    if (TempData["applicationType"] == null)
                                    {
                                        isSelected = (calTypeID == (calEntryTypes[i].ID));
                                        if (calTypeID == -1)
                                        {
                                            isSelected = true;
                                        }
                                    }
                                    else
                                    {
                                        isSelected = ((string)TempData["applicationType"] == calEntryTypes[i].ID.ToString());
                                    }
                                    var selectItem = new SelectListItem();
                                    selectItem.Text = calEntryTypes[i].AbsName;
                                    selectItem.Value = calEntryTypes[i].ID.ToString();
                                    selectItem.Selected = isSelected;
                                    entryTypes.Add(selectItem);
                                    if (TempData["applicationType"] == null)
                                    {
                                        if (isSelected)
                                        {
                                            TempData["applicationType"] = selectItem.Value.ToString();
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return entryTypes;
        }

        private void CreateUserDefinedControls()
        {
            // Renders the custom fields of the chosen entry type as raw HTML into
            // TempData["UserFields"], for the view to insert. Each field becomes a labelled row
            // whose input uses the field ID as name and id, so the POST handlers find its value
            // under that key. The previously posted value is written back attribute-encoded.
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            if (TempData["applicationType"] == null)
            {
                return;
            }

            // Reset before building, so with no fields it stays null. With no type at all, the
            // method returned before this reset and the old value remains.
            TempData["UserFields"] = null;
            CalendarEntryType calEntryType = mgr.GetCalendarEntryTypeByID(Convert.ToInt32(TempData["applicationType"]));
            CustomFieldList fieldList = mgr.GetUserDefinedFields(calEntryType);
            if (fieldList.Count == 0)
            {
                return;
            }

            // Sorted in place by ascending Position, so the rendered order follows Position rather
            // than load order.
            fieldList.Sort(delegate (CustomField x, CustomField y)
            {
                return x.Position.CompareTo(y.Position);
            });
            foreach (CustomField t in fieldList)
            {
                switch (t.UDFClass)
                {
                    // The browser limits numeric fields to -999999 through 999999. Mandatory
                    // fields of each kind get the HTML required attribute.
                    case "NUMERIC":
                        string required = string.Empty;
                        if (t.IsMandatory)
                        {
                            required = "required";
                        }

                        string control = "<div class=\"row\" style=\"margin-top: 15px; min-height:35px;\"><div class=\"col-sm-4\">" + t.Name + "</div>";
                        control += "<div class=\"col-md-8\"><span class=\"glyphicon glyphicon-paperclip\"></span> <input type=\"number\" name=\"" + t.ID + "\" id=\"" + t.ID + "\" style=\"width: 200px;\" value=\"" + System.Web.HttpUtility.HtmlAttributeEncode(Convert.ToString(TempData[t.ID.ToString()])) + "\" min=\"-999999\" max=\"999999\" " + required + "></div></div>";
                        TempData["UserFields"] += control;
                        break;

                    case "TEXT":
                        string required2 = string.Empty;
                        if (t.IsMandatory)
                        {
                            required2 = "required";
                        }

                        string control2 = "<div class=\"row\" style=\"margin-top: 15px; min-height:35px;\"><div class=\"col-sm-4\">" + t.Name + "</div>";
                        control2 += "<div class=\"col-md-8\"><span class=\"glyphicon glyphicon-paperclip\"></span> <input type=\"text\" name=\"" + t.ID + "\" id=\"" + t.ID + "\" style=\"width: 200px;\" value=\"" + System.Web.HttpUtility.HtmlAttributeEncode(Convert.ToString(TempData[t.ID.ToString()])) + "\" " + required2 + "></div></div>";
                        TempData["UserFields"] += control2;
                        break;

                    case "LISTVALUE":
                        string required3 = string.Empty;
                        if (t.IsMandatory)
                        {
                            required3 = "required";
                        }

                        string control3 = "<div class=\"row\" style=\"margin-top: 15px; min-height:35px;\"><div class=\"col-sm-4\">" + t.Name + "</div>";

                        control3 += "<div class=\"col-md-8\"><span class=\"glyphicon glyphicon-paperclip\"></span> <select name=\"" + t.ID + "\" id=\"" + t.ID + "\" style=\"width: 200px;\" value=\"" + System.Web.HttpUtility.HtmlAttributeEncode(Convert.ToString(TempData[t.ID.ToString()])) + "\" " + required3 + "></div></div>";

                        // List values come one per line; they are split on Environment.NewLine and
                        // trimmed. An empty, disabled placeholder option comes first, and the
                        // option equal to the stored value is marked selected. For example, values
                        // "A" and " B" with stored "B" select the second option.
                        string[] listvalues = t.ListOfValues.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);
                        control3 += "<option value=\"\" disabled selected></option>";
                        foreach (string value in listvalues)
                        {
                            string isSelected = null;

                            if (TempData[t.ID.ToString()] != null)
                            {
                                isSelected = TempData[t.ID.ToString()].ToString() == value.Trim() ? "selected" : "";
                            }

                            control3 += "<option value=\"" + System.Web.HttpUtility.HtmlAttributeEncode(value.Trim()) + "\"" + isSelected + ">" + System.Web.HttpUtility.HtmlEncode(value.Trim()) + "</option>";
                        }

                        control3 += "</select></div></div>";
                        TempData["UserFields"] += control3;
                        break;

                    default:
                        // Any other UDFClass produces no control.
                        System.Console.WriteLine("Default case");
                        break;
                }
            }
        }

        private bool MaySeeInfoPanel()
        {
            // Decides whether the info panel with leave figures is shown for the applicant in
            // Session["_absenceUser"]. Taken together, the two branches grant it to a logged user
            // with ID 0 and to holders of UM_ADM_USERS. They also grant it to a user viewing their
            // own data, and to a logged user who ranks as CHEF or ASSISTENT in the applicant's
            // unit when that unit is among the visible ones.
            bool maySeeInfoPanel = false;
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            AbsenceUser user = (AbsenceUser)Session["_absenceUser"];
            // Looks up the applicant's unit only among the logged user's visible trees. A null
            // result means the applicant lies outside them, and every unit-level condition is then
            // false. The applicant must have an OrgUnit.
            AbsenceOrganisationalUnit selOrgUnit = (AbsenceOrganisationalUnit)mgr.AuthOrgUnits.GetOrganisationalUnitByIDInTrees(user.OrgUnit.ID);

            bool selUserOrgUnitExists = (selOrgUnit != null);

            if (mgr.LoggedUser.ID == 0
                || mgr.LoggedUser.HasAuthorisation("UM_ADM_USERS")
                || (mgr.LoggedUser.OrgUnitLevel == Helpers.OrgUnitMemberTypes.CHEF && user.ID == mgr.LoggedUser.ID
                    && mgr.GetGlobalParameter(UM4GlobaleEinstellung.GUELTIGKEITSBEREICH_KHM.Description(), true) == "1")
                || (selUserOrgUnitExists && user.ID != mgr.LoggedUser.ID
                    && ((selOrgUnit.OrgUnitLevelOfLoggedUser == Helpers.OrgUnitMemberTypes.CHEF && mgr.GetGlobalParameter(UM4GlobaleEinstellung.GUELTIGKEITSBEREICH_EL_SACHGEBIETSLEITER.Description(), true) == "1")
                        || (selOrgUnit.OrgUnitLevelOfLoggedUser == Helpers.OrgUnitMemberTypes.ASSISTENT && mgr.GetGlobalParameter(UM4GlobaleEinstellung.GUELTIGKEITSBEREICH_EL_ABTEILUNGSLEITER.Description(), true) == "1"))))
            {
                maySeeInfoPanel = true;
            }
            else if (mgr.LoggedUser.ID == user.ID
                || (selUserOrgUnitExists && (selOrgUnit.OrgUnitLevelOfLoggedUser == Helpers.OrgUnitMemberTypes.ASSISTENT || selOrgUnit.OrgUnitLevelOfLoggedUser == Helpers.OrgUnitMemberTypes.CHEF)))
            {
                maySeeInfoPanel = true;
            }

            return maySeeInfoPanel;
        }

        private void FillInformationForm(bool isUserOverTime)
        {
            // Checks if the user has the Authorisation to see this Info.
            bool maySeeInfoPanel = MaySeeInfoPanel();
            // The flag is always set so the view can hide the panel. The Info_ values below are
            // filled only when access is granted and the year statistics exist.
            ViewData["MaySeeInfoPanel"] = maySeeInfoPanel;
            if (!maySeeInfoPanel)
            {
                return;
            }

            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            AbsenceUser user = (AbsenceUser)Session["_absenceUser"];

            // Set before the call so the manager returns statistics for the whole current year
            // even when none are stored. If it still returns null, the panel flag stays true with
            // no figures.
            mgr.GetVacationYearStatisticsForUserWithIDReturnNotNull = true;
            VacationYearStatistics vys = mgr.GetVacationYearStatisticsForUserWithID(user.ID, DateTime.Now.Year, AbsenceManagementUtil.EndOfYear(DateTime.Now.Year));
            if (vys is null)
                return;

            // Personalname
            ViewData["Info_userName"] = user.UserFullName;

            // Organisationseinheit
            ViewData["Info_userOrgUnit"] = user.OrgUnit.Name;

            // Regionalkalender
            string userRegion = user.DefaultHolidayDateList.DateListName;
            // With a parent regional calendar, the name reads as the parent followed by its own
            // name in brackets; e.g. parent "A" and own "B" give "A (B)".
            if (user.DefaultHolidayDateList.Parent != null && !string.IsNullOrEmpty(user.DefaultHolidayDateList.Parent.DateListName))
            {
                // Wenn es einen übergeordneten Regionalkalender gibt, dann wird diese dargestellt.
                userRegion = user.DefaultHolidayDateList.Parent.DateListName + " (" + user.DefaultHolidayDateList.DateListName + ")";
            }

            ViewData["Info_userRegion"] = userRegion;

            // Arbeitswoche
            List<WorkDay> dayList = new List<WorkDay>();
            // Seven weekdays from Monday to Sunday are added via AddTag; a user with ID 0 gets an
            // empty week.
            if (user.ID > 0)
            {
                List<WorkDay> wdActive = user.WorkDays.ToList();
                AddTag(dayList, wdActive, WorkWeekDay.Mo);
                AddTag(dayList, wdActive, WorkWeekDay.Tu);
                AddTag(dayList, wdActive, WorkWeekDay.We);
                AddTag(dayList, wdActive, WorkWeekDay.Th);
                AddTag(dayList, wdActive, WorkWeekDay.Fr);
                AddTag(dayList, wdActive, WorkWeekDay.Sa);
                AddTag(dayList, wdActive, WorkWeekDay.Su);
            }

            ViewData["Info_Workdays"] = dayList;

            // Figures use "0.##", showing at most two decimals and no trailing zeros; e.g. 12.5
            // shows "12.5" and 3 shows "3".
            ViewData["Info_leavePrevYear"] = vys.CarriedLeave.ToString("0.##");
            ViewData["Info_paidPrevYear"] = vys.LeavePaidBeforeExpiry.ToString("0.##");
            ViewData["Info_leaveCurYear"] = vys.AnnualLeave.ToString("0.##");
            ViewData["Info_extraLeave"] = vys.SpecialLeave.ToString("0.##");
            ViewData["Info_modLeave"] = vys.LeaveModifiersTotal.ToString("0.##");
            ViewData["Info_sumLeave"] = vys.LeaveEntitlement.ToString("0.##");

            // Expired leave is included in the approved and applied texts unless
            // VOR_VERFALL_ANZEIGEN is exactly "0".
            bool showExpiredLeave = mgr.GetGlobalParameter("VOR_VERFALL_ANZEIGEN", true) != "0";

            ViewData["Info_leaveApproved"] = vys.GenemigtText(showExpiredLeave);
            ViewData["Info_leaveApplied"] = vys.BeantragtText(showExpiredLeave);
            ViewData["Info_leaveExpired"] = vys.ExpiredLeave.ToString("0.##");
            ViewData["Info_paidCurYear"] = vys.LeavePaidAfterExpiry.ToString("0.##");
            ViewData["Info_remainingLeave"] = vys.LeaveRemaining.ToString("0.##");

            string leaveExpiration = "-";
            ViewData["Info_leaveExpirationAsDate"] = null;
            // Without an expiry date, the text is "-" and the date value stays null.
            if (vys.ExpiryDate != null)
            {
                leaveExpiration = vys.ExpiryDate.Value.ToShortDateString();
                ViewData["Info_leaveExpirationAsDate"] = vys.ExpiryDate.Value;
            }

            ViewData["Info_leaveExpiration"] = leaveExpiration;

            string overtimeFormatted = "-";

            // Overtime balance for overtime users: the previous year's remaining hours plus the
            // hours of this year's overtime entries from 1 January 00:00 to 31 December 23:59. The
            // sum is rounded to two decimals away from zero, so 10.125 becomes 10.13. Other users
            // see "-".
            if (isUserOverTime)
            {
                DateTime start = new DateTime(DateTime.Now.Year, 1, 1);
                DateTime end = new DateTime(DateTime.Now.Year + 1, 1, 1).AddMinutes(-1);

                CalendarEntryList userOverTimeEntries = mgr.GetOvertimeEntriesOfUser(user, start, end, true, true, true);

                overtimeFormatted = Math.Round(mgr.GetOverTimeLeaveOfPrevYearInHours(user, DateTime.Now.Year) + userOverTimeEntries.TotalOvertimeInHours, 2, MidpointRounding.AwayFromZero).ToString();
            }

            ViewData["Info_overtimeInHours"] = overtimeFormatted;

            // An empty memo becomes null so the view can omit the notes block.
            string notes = LoadMemo(user);

            if (string.IsNullOrEmpty(notes))
            {
                notes = null;
            }

            ViewData["Info_vacationNotes"] = notes;
        }

        private void AddTag(List<WorkDay> dayList, List<WorkDay> wdActive, WorkWeekDay day)
        {
            // Adds every active work-day record for the given weekday with work time above 0. With
            // none, it adds a placeholder with work time 0. So each weekday appears at least once,
            // and the list stays in Monday-to-Sunday order.
            IEnumerable<WorkDay> list = wdActive.Where(d => d.WeekDay == day && d.WorkTime > 0);
            if (list.Count() > 0)
            {
                dayList.AddRange(list);
            }
            else
            {
                dayList.Add(new WorkDay(day, 0));
            }
        }

        /// <summary>
        /// Extracts the public part of the user's memo as HTML for the info panel. Only text
        /// between &lt;PUBLIC&gt; and &lt;/PUBLIC&gt; is kept. &lt;BR&gt; becomes a line break,
        /// &lt;URL&gt;x&lt;/URL&gt; becomes a link opening in a new tab, and line breaks become
        /// &lt;br/&gt;. Example: "note&lt;PUBLIC&gt;Hi&lt;BR&gt;there&lt;/PUBLIC&gt;" gives
        /// "&lt;br/&gt;Hi&lt;br/&gt;there", the empty first part adding the leading break. Any
        /// exception yields null.
        /// </summary>
        private string LoadMemo(AbsenceUser user)
        {
            // Usernotizen aus den Stammdaten holen
            if (user is null)
            {
                return null;
            }

            string result = null;

            try
            {
                var mgr = (AbsenceManager)Session["_mgr"];
                string memo = user.Memo;

                if (string.IsNullOrEmpty(memo))
                {
                    // Falls back to the manager when the loaded user carries no memo text.
                    memo = mgr.GetUserMemo(user);
                }

                memo.Replace("\r\n", "");

                // Nach Umgebung 'PUBLIC'-Tag suchen (identisch mit WebApp)
                string tagStart = "<PUBLIC>";
                string endtag = "</PUBLIC>";

                // Splitting on <PUBLIC> drops empty pieces, and each piece keeps only what
                // precedes </PUBLIC>. A piece without that end tag becomes empty because IndexOf's
                // -1 is clamped to 0. parts is empty only when the memo is empty or consists of
                // <PUBLIC> tags alone.
                List<string> parts = memo.Split(new[] { tagStart }, StringSplitOptions.RemoveEmptyEntries).Select(str => str.Substring(0, Math.Max(str.IndexOf(endtag), 0))).ToList();

                if (parts.Count <= 0)
                {
                    return null;
                }

                // Scans each part for tags. Other tags that have a matching closing tag are left
                // unchanged, and a '<' without a following '>' is skipped. A tag whose closing tag
                // is missing cuts the part off at that tag.
                for (int j = 0; j < parts.Count; j++)
                {
                    int i = 0;
                    while (i < parts[j].Length)
                    {
                        if (parts[j][i] == '<')
                        {
                            // Opening tag
                            int va = parts[j].IndexOf(">", i);

                            if (va != -1)
                            {
                                // start tag:
                                string tag = parts[j].Substring(i + 1, va - i + 1 - 2).ToUpperInvariant();

                                // 1. Simple replacements: <BR>, \r\n -> <br/>
                                if (tag == "BR")
                                {
                                    // i is not advanced, so the scan continues at the inserted
                                    // line break.
                                    parts[j] = parts[j].Substring(0, i) + "\r\n" + parts[j].Substring(va + 1);
                                    continue;
                                }

                                string endtag2 = "</" + tag + ">";
                                // The closing tag is searched case-insensitively, starting from
                                // the opening tag's >.
                                int vb = parts[j].IndexOf(endtag2, va, StringComparison.InvariantCultureIgnoreCase);

                                if (vb == -1)
                                {
                                    // Fehler: schließender Tag nicht gefunden
                                    parts[j] = parts[j].Substring(0, i);
                                    break;
                                }

                                if (tag == "URL")
                                {
                                    // URL-Ersetzung
                                    string url = parts[j].Substring(va + 1, (vb - 1) - (va + 1) + 1);
                                    // The link target and text are HTML-encoded. i then moves to
                                    // the last character of the inserted anchor so its own markup
                                    // is not scanned as tags.
                                    string urlTag = "<a href=\"" + System.Web.HttpUtility.HtmlAttributeEncode(url) + "\" target=\"_blank\">" + System.Web.HttpUtility.HtmlEncode(url) + "</a>";
                                    parts[j] = parts[j].Substring(0, i) + urlTag + parts[j].Substring(vb + endtag2.Length);
                                    i += urlTag.Length - 1;
                                    continue;
                                }
                            }
                        }

                        // next
                        i++;
                    }
                }

                // Parts are joined with line breaks, and every CR LF, including those from <BR>,
                // becomes <br/>.
                result = string.Join("\r\n", parts).Replace("\r\n", "<br/>");
            }
            catch (Exception)
            {
                // Fehler ignorieren, Memo nicht anzeigen
            }

            return result;
        }

        /// <summary>
        /// Queues one message in the manager's action list, using the given text as both short and
        /// long text. EvaluateWarningLevel later copies that list to TempData["MessageList"] for
        /// MsgToShow. The message is attributed to the entry's user when one is set with an ID
        /// other than 0, else to the logged user. It changes no warning level; callers set that
        /// themselves.
        /// </summary>
        private void CreateEvaluateWarningLevel(CalendarEntry calendarEntry, string message, AType aType, ActionMessageTyp actionMessageTyp)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];

            ActionMessageEX emOne = new ActionMessageEX();

            if (calendarEntry != null && calendarEntry.User != null && calendarEntry.User.ID != 0)
            {
                emOne.AssociatedUser = calendarEntry.User;
            }
            else
            {
                emOne.AssociatedUser = mgr.LoggedUser;
            }

            emOne.ShortText = message;
            emOne.LongText = emOne.ShortText;
            emOne.ActionType = aType;
            emOne.dontAskTyp = actionMessageTyp;
            mgr.InsertActionInfo(emOne);
        }

        /// <summary>
        /// Compares the new entry with the applicant's other entries in the same period and queues
        /// a message for each collision. Entries with the same ID and deleted entries are ignored,
        /// and the rest count only if collidesWith reports an overlap. Colliders of another type
        /// are judged by the types' prioritaet values, while colliders of the same type always give
        /// an error. The same-type colliders are stored in Session["EntrysForCancel"].
        /// </summary>
        private EntryCreationWarningLevel CheckCalenderEntryPrio(CalendarEntry calendarEntry)
        {
            AppLogManager.Info(string.Format("CalendarEntry, CheckCalenderEntryPrio Start: FoundID({0}), UserId({1}), startDate({2}), endDate({3}), Typ({4}), Status({5}), priority({6})...",
                    calendarEntry.ID,
                    calendarEntry.User.ID,
                    calendarEntry.EntryStart.ToShortDateString(),
                    calendarEntry.EntryEnd.ToShortDateString(),
                    calendarEntry.Type.AbsName,
                    calendarEntry.ActualStatus,
                    calendarEntry.Type.prioritaet));

            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            EntryCreationWarningLevel warningLevel = EntryCreationWarningLevel.ECWL_NONE;
            string message = string.Empty;

            Console.WriteLine(string.Format("CheckCalenderEntryPrio {0}", calendarEntry.ID));

            // existing calendarentries
            List<CalendarEntry> lstExistingEntries = mgr.GetCalendarEntriesOfUser(calendarEntry.User.ID, calendarEntry.EntryStart, calendarEntry.EntryEnd, true, true, false, true);

            if (lstExistingEntries == null)
                lstExistingEntries = new List<CalendarEntry>();

            // Only the first entry with the new entry's ID is removed. The loop stops right after
            // Remove, because continuing to enumerate a list changed inside foreach would throw.
            foreach (CalendarEntry existingEntry in lstExistingEntries)
            {
                if (existingEntry.ID == calendarEntry.ID)
                {
                    lstExistingEntries.Remove(existingEntry);
                    break;
                }
            }

            List<CalendarEntry> lstEntriesFound = new List<CalendarEntry>();

            foreach (CalendarEntry existingEntry in lstExistingEntries)
            {
                if (!existingEntry.IsDeleted)
                {
                    lstEntriesFound.Add(existingEntry);
                }
            }

            string strFound = string.Empty;

            foreach (CalendarEntry founded in lstEntriesFound)
            {
                strFound += founded.ToString() + ";";
            }

            AppLogManager.Info(string.Format("In der Zeit zwischen {0} und {1} gefunden: {2}",
                    calendarEntry.EntryStart.ToShortDateString(),
                    calendarEntry.EntryEnd.ToShortDateString(),
                    strFound));

            List<CalendarEntry> lstCollide = new List<CalendarEntry>();

            foreach (CalendarEntry entrytocheck in lstEntriesFound)
            {
                if (calendarEntry.collidesWith(entrytocheck, true))
                {
                    lstCollide.Add(entrytocheck);
                }
            }

            // CollisionCheck Part 0 Check Overlaps with different entrytype
            foreach (CalendarEntry collider in lstCollide)
            {
                if (collider.Type.ID != calendarEntry.Type.ID)
                {
                    bool bNotToCheckOverlap = false;

                    AppLogManager.Info(string.Format("CalendarEntry, during this period they found 'different' entrytype, FoundID({0}), UserId({1}), startDate({2}), endDate({3}), Typ({4}), Status({5}), priority({6})...",
                    collider.ID,
                    collider.User.ID,
                    collider.EntryStart.ToShortDateString(),
                    collider.EntryEnd.ToShortDateString(),
                    collider.Type.AbsName,
                    collider.ActualStatus,
                    collider.Type.prioritaet));

                    // Rules for another type. A new entry with priority at most 2, or a collider
                    // with priority at most 2, passes silently. A collider with priority above 6
                    // and at least the new entry's gives an error; any other case gives a warning.
                    // Examples: new 4 against collider 8 is an error, new 9 against 8 a warning,
                    // new 5 against 3 a warning, and new 1 against anything passes.
                    if (calendarEntry.Type.prioritaet <= 2)
                    {
                        bNotToCheckOverlap = true;
                        AppLogManager.Info("CalendarEntry, during this period they found 'different' entrytype, priority <= 2, automatic response: OK");
                    }
                    else if (collider.Type.prioritaet <= 2)
                    {
                        bNotToCheckOverlap = true;
                        AppLogManager.Info(
                            "CalendarEntry(existing), during this period they found 'different' entrytype, priority <= 2, automatic response: OK");
                    }
                    else if (collider.Type.prioritaet > 6
                             && collider.Type.prioritaet >= calendarEntry.Type.prioritaet)
                    {
                        bNotToCheckOverlap = true;
                        message = string.Format(Resource.DialogCalendarEntryMsgKannNichtDurch,
                        collider.Type.AbsName,
                        calendarEntry.Type.AbsName);
                        CreateEvaluateWarningLevel(calendarEntry, message, AType.Error, ActionMessageTyp.OVERLAPS_OTHER_ENTRY_TYPE);
                        warningLevel = EntryCreationWarningLevel.ECWL_ERROR;
                        AppLogManager.Info(
                            "CalendarEntry, during this period they found 'different' entrytype, priority > 6 and greater than or equal, automatic response: CANCEL");
                    }

                    if (!bNotToCheckOverlap)
                    {

                        // Uses the one-date text when start and end are the same instant,
                        // otherwise the text naming the whole range.
                        if (calendarEntry.EntryStart == calendarEntry.EntryEnd)
                        {
                            message = string.Format(Resource.DialogCalendarEntryChangeEntrySingle,
                                calendarEntry.EntryStart.ToShortDateString(),
                                collider.Type.AbsName,
                                calendarEntry.Type.AbsName);
                        }
                        else
                        {
                            message = string.Format(Resource.DialogCalendarEntryChangeEntryMulti,
                                calendarEntry.EntryStart.ToShortDateString(),
                                calendarEntry.EntryEnd.ToShortDateString(),
                                calendarEntry.Type.AbsName);
                        }

                        CreateEvaluateWarningLevel(calendarEntry, message, AType.Warning, ActionMessageTyp.OVERLAPS_OTHER_ENTRY_TYPE_WG);

                        warningLevel = EntryCreationWarningLevel.ECWL_WARNING;
                    }
                }
            }

            // CollisionCheck Part 2 Check Overlaps with same entrytype
            List<CalendarEntry> lstCollideWithSameEntrytype = lstCollide.FindAll(x => x.Type.ID == calendarEntry.Type.ID);
            foreach (var colliderSameEneltrytype in lstCollideWithSameEntrytype)
            {
                AppLogManager.Info(string.Format("CalendarEntry, during that period, they found the 'same' entrytype , FoundID({0}), UserId({1}), startDate({2}), endDate({3}), Typ({4}), Status({5})...",
                    colliderSameEneltrytype.ID,
                    colliderSameEneltrytype.User.ID,
                    colliderSameEneltrytype.EntryStart.ToShortDateString(),
                    colliderSameEneltrytype.EntryEnd.ToShortDateString(),
                    colliderSameEneltrytype.Type.AbsName,
                    colliderSameEneltrytype.ActualStatus));

                // Every collider of the same type is an error, whatever its status.
                message = string.Format(Resource.MSG_GleichTypInGleichPeriod, colliderSameEneltrytype.Type.AbsName, colliderSameEneltrytype.EntryStart.ToShortDateString(), colliderSameEneltrytype.EntryEnd.ToShortDateString());
                CreateEvaluateWarningLevel(calendarEntry, message, AType.Error, ActionMessageTyp.OVERLAPS_SAME_ENTRY_TYPE);
                warningLevel = EntryCreationWarningLevel.ECWL_ERROR;
                AppLogManager.Info("CalendarEntry, during that period, they found the 'same' entrytype");
            }

            // Stored even when empty, replacing the list from an earlier check.
            Session["EntrysForCancel"] = lstCollideWithSameEntrytype;

            return warningLevel;
        }

        /// <summary>
        /// Runs one check of the form's entry. Both Session flags are reset first because
        /// ValidateEntry and EvaluateWarningLevel set them for this check only. It returns false
        /// when no entry can be built or validation fails, true otherwise. When the check found
        /// nothing that needs confirming (Session["_createEntry"]), it writes the created message
        /// and calls ApproveEntry at once, so a check can already save the entry.
        /// </summary>
        private bool ProofApplication()
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            Session["_exceeds"] = false;
            Session["_createEntry"] = false;

            CalendarEntry calEntry = new CalendarEntry();
            calEntry = CreateEntry((AbsenceUser)Session["_absenceUser"]);
            if (calEntry == null)
            {
                return false;
            }

            // Cleared after the entry is built and before validation, so only messages from this
            // check reach TempData["MessageList"].
            mgr.ClearActionMessageList();

            if (!ValidateEntry(calEntry))
            {
                return false;
            }

            // Any text already in TempData["msg"] at this point stops before saving and lets the
            // caller show it.
            if (TempData["msg"] != null && ((string)TempData["msg"]).Length > 0)
            {
                return true;
            }

            if ((bool)Session["_createEntry"])
            {
                TempData["msg"] = Resource.MESSAGE_EntryCreated + "<br/><br/>";
                TempData["ShowButtonOK"] = true;
                ApproveEntry();
            }

            return true;
        }

        /// <summary>
        /// Saves the entry rebuilt from TempData. A replacement marked by MsgToShow goes through
        /// CalendarEntryServices.ChangeCalendarEntry. Otherwise the manager's HalbTagZEEntryPrufen
        /// may adjust the entry, and an entry with ID 0 is created with the action CREATE. If an
        /// entry state is stored, the entry is set again with that state, the _exceeds flag and the
        /// custom field values, then the facade's SchattenArbeitszeitsaldoNachCalEntry runs. The
        /// closing EvaluateWarningLevel(null) only copies the manager's messages to
        /// TempData["MessageList"].
        /// </summary>
        private void ApproveEntry(string stellvertreter = "")
        {
            // isStellenClicked makes a second call in the same cycle return without saving.
            if (isStellenClicked)
            {
                return;
            }

            isStellenClicked = true;

            Console.WriteLine("ApproveEntry: " + DateTime.Now.ToString());

            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];

            // Hier muss der gewählte Stellvertreter gespeichrt werden
            mgr.Stellvertreter = stellvertreter;

            CalendarEntry currentEntry = CreateEntry((AbsenceUser)Session["_absenceUser"]);

            string resultText = "";
            if (Session["EntryIsReplaced"] != null)
            {
                CalendarEntryServices.ChangeCalendarEntry(currentEntry, mgr);
            }
            else
            {
                // Ab hier wird der Eintrag versendet
                currentEntry = mgr.HalbTagZEEntryPrufen(currentEntry);
                if (currentEntry.ID == 0)
                {
                    currentEntry.ID = mgr.SetCalendarEntry(currentEntry, "CREATE", false, ref resultText, false);

                }
                // Blocks the request for 250 ms between the create call and the state call.
                Thread.Sleep(250);

                string status = (string)TempData["entryState"];

                if (!string.IsNullOrEmpty(status))
                {
                    // The returned ID replaces the entry's ID.
                    currentEntry.ID = mgr.SetCalendarEntry(currentEntry, status, false, ref resultText, (bool)Session["_exceeds"], "", BuildCustomFields());
                    SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(currentEntry);
                }

            }

            currentEntry.ZESpecialHandling = true;
            EvaluateWarningLevel(null);
        }

        /// <summary>
        /// Collects the custom-field values of the chosen type for SetCalendarEntry. Each key is a
        /// new CustomField carrying only the field's ID. Fields with no TempData value, because
        /// they were not posted, are left out; an empty input still sends an empty string.
        /// </summary>
        private Dictionary<CustomField, string> BuildCustomFields()
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];

            Dictionary<CustomField, string> fieldContent = new Dictionary<CustomField, string>();
            CustomField fieldContentElement;

            CalendarEntryType calEntryType = mgr.GetCalendarEntryTypeByID(Convert.ToInt32(TempData["applicationType"]));
            CustomFieldList fieldList = mgr.GetUserDefinedFields(calEntryType);
            if (fieldList.Count > 0)
            {
                foreach (CustomField i in fieldList)
                {
                    fieldContentElement = new CustomField();
                    fieldContentElement.ID = i.ID;

                    if (TempData[i.ID.ToString()] != null)
                    {
                        fieldContent.Add(fieldContentElement, TempData[i.ID.ToString()].ToString());
                    }
                }
            }

            return fieldContent;
        }

        /// <summary>
        /// Builds a CalendarEntry for the given user from the values in TempData. It saves no
        /// entry, but writes defaults back into TempData and stores the type as the logged user's
        /// LAST_CREATED_ENTRY_TYPE setting. The form builder calls it for a trial entry,
        /// ProofApplication for checking and ApproveEntry for saving, so all three build the entry
        /// the same way from the same TempData.
        /// </summary>
        private CalendarEntry CreateEntry(AbsenceUser user)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            CalendarEntry calendarEntry = new CalendarEntry();

            calendarEntry.User = user;

            // Deputies form a chain: a slot is read only if every earlier slot holds a deputy. So
            // deputy 1 "-1" with deputy 2 "42" yields no deputy at all.
            if (TempData["selectedDeputy"] != null && (string)TempData["selectedDeputy"] != "-1" && (string)TempData["selectedDeputy"] != "")
            {
                calendarEntry.Deputy = mgr.GetUser(Convert.ToUInt64(TempData["selectedDeputy"]), false, false, true, false, false, 1);

                // Zweiter Stellvertreter
                if (TempData["selectedDeputy2"] != null && (string)TempData["selectedDeputy2"] != "-1" && (string)TempData["selectedDeputy2"] != "")
                {
                    calendarEntry.Deputy2 = mgr.GetUser(Convert.ToUInt64(TempData["selectedDeputy2"]), false, false, true, false, false, 1);

                    // Dritter Stellvertreter
                    if (TempData["selectedDeputy3"] != null && (string)TempData["selectedDeputy3"] != "-1" && (string)TempData["selectedDeputy3"] != "")
                    {
                        calendarEntry.Deputy3 = mgr.GetUser(Convert.ToUInt64(TempData["selectedDeputy3"]), false, false, true, false, false, 1);

                        // Vierter Stellvertreter
                        if (TempData["selectedDeputy4"] != null && (string)TempData["selectedDeputy4"] != "-1" && (string)TempData["selectedDeputy4"] != "")
                        {
                            calendarEntry.Deputy4 = mgr.GetUser(Convert.ToUInt64(TempData["selectedDeputy4"]), false, false, true, false, false, 1);

                            // Fünfter Stellvertreter
                            if (TempData["selectedDeputy5"] != null && (string)TempData["selectedDeputy5"] != "-1" && (string)TempData["selectedDeputy5"] != "")
                            {
                                calendarEntry.Deputy5 = mgr.GetUser(Convert.ToUInt64(TempData["selectedDeputy5"]), false, false, true, false, false, 1);
                            }
                        }
                    }
                }
            }

            calendarEntry.Type = mgr.GetCalendarEntryTypeByID(Convert.ToInt32(TempData["applicationType"]));
            // The posted period is the default time of day. The branches below replace it for
            // overtime, custom ZE and multi-day entries.
            calendarEntry.EntryDayTime = new CalendarEntryDayTime((string)TempData["entryPeriod"], "");

            if (TempData["dateStart"] == null)
            {
                calendarEntry.EntryStart = DateTime.Now.Date;
                calendarEntry.EntryEnd = DateTime.Now.Date;
            }
            else
            {
                // Dates are parsed with the server culture, the same one that wrote them with
                // ToShortDateString in the POST handlers. dateEnd must then be present as well.
                calendarEntry.EntryStart = DateTime.Parse((string)TempData["dateStart"]);
                calendarEntry.EntryEnd = DateTime.Parse((string)TempData["dateEnd"]);
            }

            if (TempData["entryState"] == null)
            {
                // A missing state is written back to TempData, so later readers such as
                // ApproveEntry and the form's state list see the type's default.
                TempData["entryState"] = calendarEntry.Type.DefaultStatus.ChangeID;
            }

            calendarEntry.BeatragtStatus = (string)TempData["entryState"];

            // Overtime entries and ZE absence days with a custom period are a single day with
            // clock times: the overtime date plus hours and minutes. Both ends default to 8:00
            // when no hour is stored.
            if (calendarEntry.Type.IsOvertime || (calendarEntry.Type.IsZeAbsenceDays && (string)TempData["entryPeriod"] == "CUSTOM"))
            {
                calendarEntry.EntryDayTime = new CalendarEntryDayTime("ALL_DAY", "");

                if (TempData["dateOvertime"] == null)
                {
                    calendarEntry.EntryStart = DateTime.Now.Date;
                    calendarEntry.EntryEnd = DateTime.Now.Date;
                }
                else
                {
                    calendarEntry.EntryStart = DateTime.Parse((string)TempData["dateOvertime"]);
                    calendarEntry.EntryEnd = DateTime.Parse((string)TempData["dateOvertime"]);
                }

                if (TempData["startHour"] == null)
                {
                    calendarEntry.EntryStart = calendarEntry.EntryStart.AddHours(8);
                    TempData["startHour"] = "8";
                }
                else
                {
                    calendarEntry.EntryStart = calendarEntry.EntryStart.AddHours(Convert.ToInt32(TempData["startHour"]));
                }

                if (TempData["startMinute"] != null)
                {
                    calendarEntry.EntryStart = calendarEntry.EntryStart.AddMinutes(Convert.ToInt32(TempData["startMinute"]));
                }

                if (TempData["endHour"] == null)
                {
                    calendarEntry.EntryEnd = calendarEntry.EntryEnd.AddHours(8);
                    TempData["endHour"] = "8";
                }
                else
                {
                    calendarEntry.EntryEnd = calendarEntry.EntryEnd.AddHours(Convert.ToInt32(TempData["endHour"]));
                }

                if (TempData["endMinute"] != null)
                {
                    calendarEntry.EntryEnd = calendarEntry.EntryEnd.AddMinutes(Convert.ToInt32(TempData["endMinute"]));
                }

                // Length in whole minutes between the two times; e.g. 08:00 to 11:30 gives 210.
                calendarEntry.OverTime = (int)(calendarEntry.EntryEnd - calendarEntry.EntryStart).TotalMinutes;

                // With OverTimeMinutes up to 360, the entry counts as a half day, and the half
                // holding more of the span wins, measured around noon. 08:00 to 11:30 has 4 hours
                // before noon and -30 minutes after, so it is MORNING. 13:00 to 16:00 has -1 hour
                // before and 4 hours after, so it is AFTERNOON; a tie also gives AFTERNOON. Longer
                // spans are ALL_DAY.
                DateTime middleDay = new DateTime(calendarEntry.EntryStart.Year, calendarEntry.EntryStart.Month, calendarEntry.EntryStart.Day, 12, 0, 0);
                TimeSpan morningDuration = middleDay - calendarEntry.EntryStart;
                TimeSpan afternoonDuration = calendarEntry.EntryEnd - middleDay;
                calendarEntry.EntryDayTime = calendarEntry.OverTimeMinutes <= 360
                    ? (morningDuration <= afternoonDuration
                        ? new CalendarEntryDayTime("AFTERNOON", Resources.Resource.CalendarEntryDayTimeAFTERNOON)
                        : new CalendarEntryDayTime("MORNING", Resources.Resource.CalendarEntryDayTimeMORNING))
                    : new CalendarEntryDayTime("ALL_DAY", Resources.Resource.CalendarEntryDayTimeALL_DAY);
                calendarEntry.StartNachmittag = false;
                calendarEntry.EndVormittag = false;

                if (calendarEntry.Type.IsZeAbsenceDays && (string)TempData["entryPeriod"] == "CUSTOM")
                {
                    calendarEntry.IstOverTimeCustom = true;
                }
            }
            else if (calendarEntry.Type.IsZeAbsenceDays)
            {
                // Other ZE absence-day entries cover the start date only, and half-day flags do
                // not apply.
                calendarEntry.EntryEnd = calendarEntry.EntryStart;
                calendarEntry.StartNachmittag = false;
                calendarEntry.EndVormittag = false;
            }
            else if (calendarEntry.EntryStart != calendarEntry.EntryEnd)
            {
                // Entries spanning several dates are whole days. The first day starts in the
                // afternoon, or the last ends in the morning, when the matching box was ticked.
                calendarEntry.EntryDayTime = new CalendarEntryDayTime("ALL_DAY", "");

                if (TempData["startNachmittag"] != null && ((string)TempData["startNachmittag"]).Equals("on"))
                {
                    calendarEntry.StartNachmittag = true;
                }

                if (TempData["endeVormittag"] != null && ((string)TempData["endeVormittag"]).Equals("on"))
                {
                    calendarEntry.EndVormittag = true;
                }
            }
            else
            {
                // A single-date entry keeps the posted period and uses no half-day flags.
                calendarEntry.StartNachmittag = false;
                calendarEntry.EndVormittag = false;
            }

            // FLEXI_CAPTION types take their caption from the posted flexName field.
            if (calendarEntry.Type.CalClass == "FLEXI_CAPTION")
            {
                calendarEntry.Caption = (string)TempData["flexText"];
            }

            //s26212
            if (calendarEntry.Type.IsZeAbsenceDays && (!calendarEntry.IstOverTimeCustom))
            {
                // For ZE absence days other than custom, OverTime is set to the day's target
                // working time from the facade. For a half day it is halved and truncated, so 485
                // target minutes give 242.
                if (calendarEntry.EntryDayTime.ID == "ALL_DAY")
                {
                    // Änderung, da bei halbem Urlaub die Überzeit angezählt wurde
                    // Person arbeitet Mo 10 Stunden
                    // Person nimmt Montag voll Urlaub -> Überzeiteingang wird erzeugt 10 Stunden
                    // Person nimmt Montag halb Urlaub -> Überzeiteingang wird erzeugt = 0
                    calendarEntry.OverTime = (int)SingletonBusinessFacade.Instance.GetSollArbeitsZeit(calendarEntry.User, calendarEntry.EntryStart, false, calendarEntry.ID).TotalMinutes;
                }
                else
                {
                    double OvertimeHalf = SingletonBusinessFacade.Instance.GetSollArbeitsZeit(calendarEntry.User, calendarEntry.EntryStart, false, calendarEntry.ID).TotalMinutes;
                    if (OvertimeHalf == 0)
                    {
                        calendarEntry.OverTime = 0;
                    }
                    else
                    {
                        calendarEntry.OverTime = (int)(OvertimeHalf / 2);
                    }
                }
            }

            calendarEntry.Comment = (string)TempData["infoText"];
            // Written on every call, including the trial entry of each form render; GetEntryTypes
            // later reads it as the user's last type.
            mgr.SetUserSettings(mgr.LoggedUser.ID, "LAST_CREATED_ENTRY_TYPE", calendarEntry.Type.ID.ToString());

            return calendarEntry;
        }

        /// <summary>
        /// Validates the entry and returns false only when the logged user lacks the right for the
        /// requested state or the ZE check fails, each time with text in TempData["msg"]. Other
        /// problems come back as queued messages. Even an error level returns true, so the POST
        /// shows them through MsgToShow, while EvaluateWarningLevel keeps _createEntry false and
        /// nothing is saved.
        /// </summary>
        private bool ValidateEntry(CalendarEntry entry)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            List<AbsenceUser> affUsers = new List<AbsenceUser>();
            affUsers.Add(entry.User);
            List<AbsenceUser> depUsers = new List<AbsenceUser>();
            depUsers.Add(entry.Deputy);

            string resultText = null;

            if (!mgr.CheckCalendarEntryAction(entry, (string)TempData["entryState"], false, ref resultText, false, false))
            {
                TempData["msg"] += Resource.MESSAGE_ERROR + "<br/>" + Resource.MESSAGE_NoRightsForThisAction + "<br/>";
                return false;
            }

            // ECWL_NOCHECK skips every collision and limit test and is turned into a plain
            // warning, so such an entry always needs confirmation.
            EntryCreationWarningLevel wLevel = mgr.TestEntryCreateRights(entry, entry.User, affUsers);

            if(wLevel != EntryCreationWarningLevel.ECWL_NOCHECK)
            {
                // The manager's own limit test runs first. The type's configured limit is tested
                // only when that test found nothing and a limit value exists.
                EntryCreationWarningLevel entryExceeds = mgr.EntryExceeds(entry, entry.User);

                if (entry.Type.LimitPossible && entryExceeds == EntryCreationWarningLevel.ECWL_NONE)
                {
                    if (entry.Type.LimitValue != null)
                    {
                        entryExceeds = EntryExceedsLimit(entry, entry.User);
                    }
                }

                // Remembered for ApproveEntry, which passes it to SetCalendarEntry.
                Session["_exceeds"] = entryExceeds != EntryCreationWarningLevel.ECWL_NONE;
                // Levels are combined as flags with OR. A warning from one test and an error from
                // another thus give both bits, and the error bit decides.
                wLevel |= entryExceeds;
                wLevel |= CheckCalenderEntryPrio(entry);
                wLevel |= mgr.TestForDeputyCollisionsRG(entry);
                wLevel |= mgr.TestSkillAttendance(entry);
            }
            else
            {
                wLevel = EntryCreationWarningLevel.ECWL_WARNING;
            }

            // An error level returns true here: the messages are already queued and the caller
            // shows them.
            if (!EvaluateWarningLevel(wLevel)) 
            {
                return true;
            }

            // A level of exactly a warning needs the user's confirmation first, so the ZE check
            // below is skipped for now.
            if (wLevel == EntryCreationWarningLevel.ECWL_WARNING)
            {
                return true;
            }

            // For ZE absence-day types while ZE is active, a failed CheckZEEintrag replaces the
            // message with its text followed by "~" and fails the check. _createEntry may already
            // be true here, but ProofApplication stops on false before saving anything.
            if (EvrolorController.ZEIsActive() && entry.Type.CalClass.Equals("ZE_MOD_ABSENCE_DAYS"))
            {
                string msg = "";
                if (!CheckZEEintrag(ref msg, entry))
                {
                    TempData["msg"] = msg + "~";
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Tests the type's configured limit and queues a message when it is exceeded; LimitValue
        /// must be set. Limit type 1 is a yearly total: the working-day length of the applicant's
        /// non-deleted entries of this type in the start date's year, plus the day multipliers of
        /// the new entry. Example: limit 5, existing 3.5 days and a new two-day entry at multiplier
        /// 1 each give 5.5, an excess of 0.5. Any other limit type compares only this entry's
        /// length in days.
        /// </summary>
        private EntryCreationWarningLevel EntryExceedsLimit(EvroLor.Utils.CalendarEntry calendarEntry, AbsenceUser absenceUser)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            EntryCreationWarningLevel evaluate = EntryCreationWarningLevel.ECWL_NONE;
            int year = calendarEntry.EntryStart.Year;
            decimal limit = calendarEntry.Type.LimitValue.Value;

            if (calendarEntry.Type.LimitType == 1)
            {
                DateTime end = AbsenceManagementUtil.EndOfYear(year);
                VacationYearStatistics vys = mgr.GetVacationYearStatisticsForUserWithIDAddMissing(absenceUser.ID, year, end);

                // The day list is computed and stored on the entry itself so its multipliers can
                // be summed.
                calendarEntry.EntryDays = mgr.EntryDaysCalculate(calendarEntry);

                decimal total = 0;
                foreach (CalendarEntry entry in vys.UserEntries)
                {
                    if (entry.Type.ID == calendarEntry.Type.ID && !entry.IsDeleted)
                    {
                        total += entry.TotalLengthInWorkDays;
                    }
                }

                foreach (CalendarEntryDay calEntryDay in calendarEntry.EntryDays)
                {
                    total += calEntryDay.DayMultiplier;
                }

                if (total > limit)
                {
                    decimal overlap = total - limit;

                    ActionMessageEX emOne = new ActionMessageEX();
                    string warning = string.Format(Resource.EntryExceedsLimitValueInPeriod, limit, overlap, year);
                    emOne.AssociatedUser = absenceUser;
                    emOne.ShortText = warning;
                    emOne.LongText = warning;

                    // The message is an error only when the type is configured for errors.
                    // Otherwise it is a warning carrying the EXEEDS_ENTRY_LIMIT type, and the
                    // single-entry branch below decides the same way.
                    if (calendarEntry.Type.NotificationTypeWarningLevel == EntryCreationWarningLevel.ECWL_ERROR)
                    {
                        emOne.ActionType = AType.Error;
                        evaluate = EntryCreationWarningLevel.ECWL_ERROR;
                    }
                    else
                    {
                        emOne.ActionType = AType.Warning;
                        evaluate = EntryCreationWarningLevel.ECWL_WARNING;
                        emOne.dontAskTyp = ActionMessageTyp.EXEEDS_ENTRY_LIMIT;
                    }

                    mgr.InsertActionInfo(emOne);

                    return evaluate;
                }

                return evaluate;
            }

            if (calendarEntry.TotalLengthInDays > limit)
            {
                decimal overlap = calendarEntry.TotalLengthInDays - limit;

                ActionMessageEX emOne = new ActionMessageEX();
                string warning = string.Format(Resource.EntryExceedsLimitValueInCoherent, limit, overlap);
                emOne.AssociatedUser = absenceUser;
                emOne.ShortText = warning;
                emOne.LongText = warning;

                if (calendarEntry.Type.NotificationTypeWarningLevel == EntryCreationWarningLevel.ECWL_ERROR)
                {
                    emOne.ActionType = AType.Error;
                    evaluate = EntryCreationWarningLevel.ECWL_ERROR;
                }
                else
                {
                    emOne.ActionType = AType.Warning;
                    evaluate = EntryCreationWarningLevel.ECWL_WARNING;
                    emOne.dontAskTyp = ActionMessageTyp.EXEEDS_ENTRY_LIMIT;
                }

                mgr.InsertActionInfo(emOne);

                return evaluate;
            }

            return evaluate;
        }

        /// <summary>
        /// Copies the manager's latest messages into TempData["MessageList"] and interprets a flag
        /// level. With null, it only copies and returns true. A level with the error bit returns
        /// false. A level without the warning bit sets Session["_createEntry"], meaning the entry
        /// may be saved without asking. Examples: ECWL_NONE sets the flag and returns true,
        /// ECWL_WARNING returns true without it, and ECWL_WARNING | ECWL_ERROR returns false.
        /// </summary>
        private bool EvaluateWarningLevel(EntryCreationWarningLevel? lvl)
        {
            AbsenceManager mgr = (AbsenceManager)Session["_mgr"];
            TempData["MessageList"] = mgr.GetLastActionInfo();

            if (lvl == null)
            {
                // wenn kein Warnlevel für den Eintrag
                return true;
            }

            if ((lvl & EntryCreationWarningLevel.ECWL_ERROR) != EntryCreationWarningLevel.ECWL_NONE)
            {
                return false;
            }

            if ((lvl & EntryCreationWarningLevel.ECWL_WARNING) == EntryCreationWarningLevel.ECWL_NONE)
            {
                Session["_createEntry"] = true;
               
            }

            return true;
        }

        /// <summary>
        /// Returns the first line that contains the given text, using the culture-sensitive
        /// string.IndexOf, or an empty string when none does.
        /// </summary>
        private string FindMessage(string[] msg, string message)
        {
            foreach (string line in msg)
            {
                if (line.IndexOf(message) != -1)
                {
                    return line;
                }
            }

            return "";
        }

        #endregion Methods
    }
}
