using System;
using System.Collections.Generic;
using System.Linq;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient.GuiLogic
{
    /// <summary>
    /// The messages of an entry of the time table (wndTimeTable) and the links each one offers.
    /// </summary>
    public static class ZeittabelleGuiService
    {
        /// <summary>
        /// The messages about the entry, oldest first: those of its actions (requests and the
        /// decisions on them) and those of the day checks of its employee's day.
        /// </summary>
        public static List<TimeTableMessage> NachrichtenDesEintrags(TimeTableEntry eintrag)
        {
            SingletonBusinessFacade facade = SingletonBusinessFacade.Instance;
            return facade.GetActionHistoryOfTimeStamp(eintrag.ID).SelectMany(action => facade.GetMessagesRelatedToAction(action.ID))
                .Concat(facade.GetMessagesRelatedToDayIssues(eintrag.UserID).Where(m => m.LinkedObject.LinkedDate?.Date == eintrag.TimeStamp.Date))
                .OrderBy(m => m.CreationDate).ToList();
        }

        /// <summary>
        /// The links of a message, each as the language key of its caption and its target: the
        /// request (show, and approve and reject while it is pending), the employee's day.
        /// </summary>
        public static List<KeyValuePair<string, Uri>> Verweise(TimeTableMessage message)
        {
            var links = new List<KeyValuePair<string, Uri>>();
            MessageLinkedObject linked = message.LinkedObject;
            if (linked?.StampActionID != null)
            {
                TimeTableAction action = SingletonBusinessFacade.Instance.GetTimeTableAction(linked.StampActionID.Value);
                links.Add(new KeyValuePair<string, Uri>("LinkShow", action.GetBaseUri().AddAction(HyperlinkAction.View)));
                if (action.ActionState == TimeTableActionStates.Pending)
                {
                    links.Add(new KeyValuePair<string, Uri>("BtnApprove", action.GetBaseUri().AddAction(HyperlinkAction.App)));
                    links.Add(new KeyValuePair<string, Uri>("BtnReject", action.GetBaseUri().AddAction(HyperlinkAction.Thumb_Down)));
                }
            }
            if (linked?.UserID != null && linked.LinkedDate.HasValue)
            {
                User user = new User { ID = linked.UserID.Value };
                links.Add(new KeyValuePair<string, Uri>("LinkUserDay", new TimeTableDay { User = user, Date = linked.LinkedDate.Value }.GetBaseUri().AddAction(HyperlinkAction.View)));
            }
            return links;
        }
    }
}
