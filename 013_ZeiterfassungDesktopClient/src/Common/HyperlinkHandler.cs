/*
 * Routes internal links whose host is local and whose path starts with object to time-tracking
 * windows. Navigate splits the URI path into segments and reads the action from the query string.
 * It then passes entry, entryaction and userday links to NavigateEntry, NavigateAction and
 * NavigateUserDay. These load data through SingletonBusinessFacade and open modal windows. Any
 * other host, or a first segment other than object, throws NotImplementedException, while an
 * unknown kind after object is ignored.
 */
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Logic;
using Evrolor.Zeiterfassung.Data;
using System;
using System.Linq;
using System.Web;
using System.Windows;
using System.Globalization;

namespace Zeiterfassung.DesktopClient.Common
{
    public static class HyperlinkHandler
    {
        public static void Navigate(Uri url)
        {
            if (url.Host != "local")
            {
                throw new NotImplementedException();
            }
            // For local/object/entry/42/, Segments is "/", "object/", "entry/", "42/". Removing
            // the slashes gives "", "object", "entry", "42", and Skip(1) drops the empty root.
            var parts = url.Segments.Select(s => s.Replace("/", String.Empty)).Skip(1);
            if (parts.First() == "object")
            {
                //location for entries, your parts list would now read:
                //"object"
                //"entry/{entryid}/"
                //"userday/{userid}/{dateTimeOffset}"
                var restParts = parts.Skip(1);
                // The action query parameter is required: when it is absent, the lookup below
                // returns null and Enum.Parse throws.
                var query = HttpUtility.ParseQueryString(url.Query);
                switch (restParts.First())
                {
                    case "entry":
                        {
                            // The segment after the kind is the ID; if it is missing, ElementAt
                            // throws ArgumentOutOfRangeException.
                            var entryid = DeserializeUriLong(restParts.ElementAt(1));
                            var action = ParseUriAction(query["action"]);
                            NavigateEntry(entryid, action);
                            break;
                        }
                    case "entryaction":
                        {
                            var actionid = DeserializeUriLong(restParts.ElementAt(1));
                            var action = ParseUriAction(query["action"]);
                            NavigateAction(actionid, action);
                            break;
                        }
                    case "userday":
                        {
                            var userid = DeserializeUriLong(restParts.ElementAt(1));
                            // The date segment must be a URL-encoded round-trip ("o") timestamp,
                            // or ParseExact throws FormatException.
                            var dateTimeOffset = DeserializeUriDateTimeOffset(restParts.ElementAt(2));
                            var action = ParseUriAction(query["action"]);
                            NavigateUserDay(userid, dateTimeOffset, action);
                            break;
                        }
                }
                return;
            }
            throw new NotImplementedException();
        }

        /// <summary>
        /// Opens the correction window for the timestamp with this ID as a modal dialog owned by
        /// the main window.
        /// </summary>
        public static void NavigateEntry(long entryID, HyperlinkAction action)
        {
            MainWindow owner = Application.Current.MainWindow as MainWindow;
            wndCorrection wndCorr = new wndCorrection() { Owner = owner };
            var stamp = SingletonBusinessFacade.Instance.GetTimeStampByID(entryID);
            wndCorr.EditTimestamp(stamp);
            wndCorr.ShowDialog();
        }

        public static void NavigateAction(long actionID, HyperlinkAction action)
        {
            MainWindow owner = Application.Current.MainWindow as MainWindow;
            var zeItem = SingletonBusinessFacade.Instance.GetTimeTableAction(actionID);
            // View opens the timetable preset to the target user, the entry's date and the entry
            // itself, and returns before any state or permission check.
            if (action == HyperlinkAction.View)
            {                
                new wndTimeTable(false)
                {
                    overrideUserOnLoad = SingletonBusinessFacade.Instance.GetUserByID(zeItem.TargetUserID),
                    overrideDateOnLoad = SingletonBusinessFacade.Instance.GetTimeStampByID(zeItem.TimeTableEntryID).TimeStamp,
                    overrideEntryIdOnLoad = zeItem.TimeTableEntryID,
                }.ShowDialog();
                return;
            }
            // Only open actions can be decided; closed ones report their status instead. A state
            // that counts as both executed and deleted gets both texts appended.
            if (zeItem.ActionState != TimeTableActionStates.Open)
            {
                string msg = owner.GetResourceString("MsgActionDone") + ".\r\n" + owner.GetResourceString("TxtStatus") + ": ";
                if (zeItem.ActionState.IsCountedAsExecuted())
                {
                    msg += owner.GetResourceString("TxtApproved");
                }
                if (zeItem.ActionState.IsCountedAsDeleted())
                {
                    msg += owner.GetResourceString("TxtRejected");
                }
                MessageBox.Show(msg);
                return;
            }   
            // The logged-in user must be allowed to decide this action type for the target user
            // before anything is approved or denied.
            if (!SingletonBusinessFacade.Instance.LoggedUserMayDecideAction(zeItem.ActionType,
                                                                                    zeItem.TargetUserID))
            {
                MessageBox.Show(owner.GetResourceString("MsgUserHasNoPermission"));
                return;
            }
            // App approves and Thumb_Down denies; any other value makes no decision but still
            // refreshes the timetables below.
            if (action == HyperlinkAction.App)
            {
                SingletonBusinessFacade.Instance.AcceptTimeTableDecisionAction(owner.loginInfo,
                    zeItem);
                MessageBox.Show(owner.GetResourceString("MsgActionApproved"));
            }
            if (action == HyperlinkAction.Thumb_Down)
            {
                SingletonBusinessFacade.Instance.DenyTimeTableDecisionAction(owner.loginInfo,
                    zeItem);
                MessageBox.Show(owner.GetResourceString("MsgActionDispproved"));
            }
            // Reloads every visible timetable window so the new state shows. A failing reload is
            // logged and does not stop the remaining windows.
            foreach (var timetable in Application.Current.Windows.OfType<wndTimeTable>())
            {
                try
                {
                    if (timetable != null && timetable.Visibility == Visibility.Visible)
                    {
                        timetable.LoadEntries(false);
                    }
                }
                catch (Exception ex)
                {
                    EvroLor.Utils.Data.BL.AppLogManager.Error(ex);
                }
            }
        }

        /// <summary>
        /// Opens the timetable preselected to the given user and date as a modal dialog.
        /// </summary>
        public static void NavigateUserDay(long userid, DateTimeOffset date, HyperlinkAction action)
        {
            var owner = Application.Current.MainWindow as MainWindow;
            new wndTimeTable(false)
            {
                overrideUserOnLoad = SingletonBusinessFacade.Instance.GetUserByID(userid),
                overrideDateOnLoad = date,
            }.ShowDialog();
        }
        #region deserialize uris
        /// <summary>
        /// Each value is URL-decoded, then parsed with invariant culture; malformed input throws
        /// FormatException.
        /// </summary>
        private static long DeserializeUriLong(string urlLong) =>
            long.Parse(HttpUtility.UrlDecode(urlLong), CultureInfo.InvariantCulture);
        private static int DeserializeUriInt(string urlInt) =>
            int.Parse(HttpUtility.UrlDecode(urlInt), CultureInfo.InvariantCulture);
        private static DateTimeOffset DeserializeUriDateTimeOffset(string urlDate) =>
            DateTimeOffset.ParseExact(HttpUtility.UrlDecode(urlDate), "o", CultureInfo.InvariantCulture);
        #endregion
        /// <summary>
        /// Matching ignores case, so action=view selects View; an unknown name throws
        /// ArgumentException.
        /// </summary>
        private static HyperlinkAction ParseUriAction(string actionName) =>
            (HyperlinkAction)Enum.Parse(typeof(HyperlinkAction), actionName, true);
    }
}
