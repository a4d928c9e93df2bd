using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils.Data.BL;
using System;
using System.Linq;

namespace Evrolor.Zeiterfassung.Logic
{
    /// <summary>
    /// Klasse für die Lokalisierung der Zeiterfassung-Datenobjekte
    /// </summary>
    public class DataLocalizer
    {
        private static DataLocalizer instance;


        /// <summary>
        /// Holt die Ressourcen für die Lokalisierung.
        /// (Im Singleton-Framework kann der Getter nicht injeziert werden, deshalb hier als Public Member)
        /// </summary>
        public Data.Interfaces.IResourceGetter ResourceGetter
        {
            // Must be assigned before use. Every method except LocalizeNettoZeitMessage calls it
            // without a null check.
            get;
            set;
        }

        /// <summary>
        /// Singleton Constructor
        /// </summary>
        private DataLocalizer()
        {
        }
        
        /// <summary>
        /// Gibt das Singleton zurück
        /// </summary>
        public static DataLocalizer Instance
        {
            get
            {
                // The instance is created on first access and shared by all callers, so the
                // ResourceGetter assigned to it applies everywhere.
                if (instance == null)
                {
                    instance = new DataLocalizer();
                }
                return instance;
            }
        }

        #region Helpers

        /// <summary>
        /// Genderisiert einen Ressourcen-Template-Key
        /// </summary>
        /// <param name="templateKey">Der Template-Key im Basis-Format</param>
        /// <param name="gender">Das Geschlecht für die Vertemplatung</param>
        /// <returns>Der vertemplatete Resourcen-Key</returns>
        public static string GenderizeTemplateKey(string templateKey, Gender gender)
        {
            // Each gender maps to a key suffix. For example, "Template_OfUser" with Male becomes
            // "Template_OfUser_m". The resources must contain a matching key for every variant
            // that can occur.
            switch (gender)
            {
                case Gender.None:
                    return templateKey;
                case Gender.Male:
                    return templateKey + "_m";
                case Gender.Female:
                    return templateKey + "_f";
                // Reached only for values outside the Gender members, such as an integer cast to
                // Gender. The value is logged and then thrown as an ArgumentException.
                default:
                    AppLogManager.Error("GenderizeTemplateKey; Unrecognized gender!");
                    throw new ArgumentException("Unrecognized gender!");
            }
        }
        #endregion

        #region Lokalisierungen

        /// <summary>
        /// Lokalisiert ein Datum
        /// </summary>
        /// <param name="dto">Das Datumsobjekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeDateTimeCustom(DateTimeOffset dto)
        {
            // Uses dto.DateTime, so the stored clock time is shown and the offset is dropped. Date
            // and time follow the current culture's short patterns.
            return string.Format(ResourceGetter.Get("Template_Date_Time_Custom"), dto.DateTime.ToShortDateString(), dto.DateTime.ToShortTimeString());
        }

        /// <summary>
        /// Lokalisiert eine Mitarbeiter-Bezeichnung
        /// </summary>
        /// <param name="user">Das Mitarbeiter-Objekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeUser(User user)
        {
            return string.Format(ResourceGetter.Get("Template_User_Name"), user.FirstName, user.SurName);
        }

        /// <summary>
        /// Lokalisiert eine Mitarbeiter-Anzeige nach deren Stempeln
        /// </summary>
        /// <param name="user">Das Mitarbeiter-Objekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeByUserStamp(User user)
        {
            // Uses the same name format as LocalizeUser, wrapped in the gendered template. For a
            // female user the key is Template_ByUserStamp_f.
            string userName = string.Format(ResourceGetter.Get("Template_User_Name"), user.FirstName, user.SurName);
            string templateKey = GenderizeTemplateKey("Template_ByUserStamp",user.Gender);
            return string.Format(ResourceGetter.Get(templateKey), userName);
        }

        /// <summary>
        /// Lokalisiert eine Mitarbeiter-Anzeige des Mitarbeiters
        /// </summary>
        /// <param name="user">Das Mitarbeiter-Objekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeOfUser(User user)
        {
            string userName = string.Format(ResourceGetter.Get("Template_User_Name"), user.FirstName, user.SurName);
            string templateKey = GenderizeTemplateKey("Template_OfUser", user.Gender);
            return string.Format(ResourceGetter.Get(templateKey), userName);
        }

        /// <summary>
        /// Lokalisiert eine Mitarbeiter-Anzeige beim Mitarbeiter
        /// </summary>
        /// <param name="user">Das Mitarbeiter-Objekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeAtUser(User user)
        {
            string userName = string.Format(ResourceGetter.Get("Template_User_Name"), user.FirstName, user.SurName);
            string templateKey = GenderizeTemplateKey("Template_AtUser", user.Gender);
            return string.Format(ResourceGetter.Get(templateKey), userName);
        }

        /// <summary>
        /// Baut das Stempel-Label eines Stempel-Objekts
        /// </summary>
        /// <param name="timestamp">Das Stempel-Objekt</param>
        /// <returns>Das Stempel-Label</returns>
        public string BuildStampLabel(TimeTableEntry timestamp)
        {
            // Check-in/out entries use the Coming or Going button text. Every other type shows its
            // own type name.
            string typeLabel = timestamp.IsCheckInOut ? ResourceGetter.Get(timestamp.IsStart ? "BtnComing" : "BtnGoing") : timestamp.Type.Name;
            typeLabel = "\"" + typeLabel + "\"";

            // Only types other than check-in/out get a begin or end suffix, because the
            // Coming/Going label already carries the direction.
            string checkInOutLabel = timestamp.IsCheckInOut ? string.Empty : " (" + ResourceGetter.Get(timestamp.IsStart ? "TxtBegin" : "TxtEnd") + ")";

            // Example: a started type "X" in project "P" gives "X" (TxtBegin text) TxtInProject
            // text "P". An empty project adds nothing.
            string projectLabel = timestamp.Project.IsEmptyProject ? string.Empty : " " + ResourceGetter.Get("TxtInProject") + " \"" + timestamp.Project.Name + "\"";

            return typeLabel + checkInOutLabel + projectLabel;
        }

        /// <summary>
        /// Lokalisiert einen Stempel als Prompt Message für Windows Desktop
        /// </summary>
        /// <param name="timestamp">Der Zeitstempel</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeTimeStampForDesktopPrompt(TimeTableEntry timestamp)
        {
            // Desktop prompts name the user plainly. The mail variants use the gendered by-user
            // phrase instead.
            User userOfTimeStamp = SingletonBusinessFacade.Instance.GetUserByID(timestamp.UserID);
            return string.Format(ResourceGetter.Get("Template_TimeStamp_Line_Static"), BuildStampLabel(timestamp), LocalizeUser(userOfTimeStamp), LocalizeDateTimeCustom(timestamp.TimeStamp));
        }

        /// <summary>
        /// Lokalisiert eine Stempelverschiebung als Prompt Message für Windows Desktop
        /// </summary>
        /// <param name="timestamp">Das verschobene Stempelobjekt</param>
        /// <param name="oldValue">Der alte Zeitwert</param>
        /// <param name="newValue">Der neue Zeitwert</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeTimeStampMoveForDesktopPrompt(TimeTableEntry timestamp, DateTimeOffset oldValue, DateTimeOffset newValue)
        {
            User userOfTimeStamp = SingletonBusinessFacade.Instance.GetUserByID(timestamp.UserID);
            return string.Format(ResourceGetter.Get("Template_TimeStamp_Line_Moved"), BuildStampLabel(timestamp), LocalizeUser(userOfTimeStamp), LocalizeDateTimeCustom(oldValue), LocalizeDateTimeCustom(newValue));
        }

        /// <summary>
        /// Lokalisiert einen Stempel als zu versendende Tabellen-Zeile in einer Mail
        /// </summary>
        /// <param name="timestamp">Der Zeitstempel</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeTimeStampForMail(TimeTableEntry timestamp)
        {
            User userOfTimeStamp = SingletonBusinessFacade.Instance.GetUserByID(timestamp.UserID);
            return string.Format(ResourceGetter.Get("Template_TimeStamp_Table_Static"), BuildStampLabel(timestamp), LocalizeByUserStamp(userOfTimeStamp), LocalizeDateTimeCustom(timestamp.TimeStamp));
        }

        /// <summary>
        /// Lokalisiert eine Stempelverschiebung als zu versendende Tabellen-Zeile fürr eine Mail
        /// </summary>
        /// <param name="timestamp">Das verschobene Stempelobjekt</param>
        /// <param name="oldValue">Der alte Zeitwert</param>
        /// <param name="newValue">Der neue Zeitwert</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeTimeStampMoveForMail(TimeTableEntry timestamp, DateTimeOffset oldValue, DateTimeOffset newValue)
        {
            User userOfTimeStamp = SingletonBusinessFacade.Instance.GetUserByID(timestamp.UserID);
            return string.Format(ResourceGetter.Get("Template_TimeStamp_Table_Moved"), BuildStampLabel(timestamp), LocalizeByUserStamp(userOfTimeStamp), LocalizeDateTimeCustom(oldValue), LocalizeDateTimeCustom(newValue));
        }

        /// <summary>
        /// Lokalisiert den Kommentar eines Stempels als Template für Mail
        /// </summary>
        /// <param name="timestamp">Das Stempelobjekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeEntryCommentForMail(TimeTableEntry timestamp)
        {
            // Null, empty or whitespace-only comments yield an empty string, so the comment frame
            // is left out entirely.
            if (!String.IsNullOrWhiteSpace(timestamp.Comment))
            {
                return string.Format(ResourceGetter.Get("Template_Frame_Entry_Comment"), timestamp.Comment);
            }

            return string.Empty;
        }

        /// <summary>
        /// Lokalisiert einen Aktionstype 
        /// </summary>
        /// <param name="actionType">Der Aktionstype</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeActionType(TimeTableActionTypes actionType)
        {
            // The resource key is built from the enum member name. Renaming a TimeTableActionTypes
            // member therefore means renaming its resource, e.g.
            // Enum_Zeiterfassung.Data.TimeTableActionTypes.Correction.
            string typeTemplate = "Enum_Zeiterfassung.Data.TimeTableActionTypes." + actionType.ToString();
            return ResourceGetter.Get(typeTemplate);
        }


        /// <summary>
        /// Lokalisiert eine Aktion für Desktop-Prompts
        /// </summary>
        /// <param name="action">Das Aktionsobjekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeActionAsRequest(TimeTableAction action)
        {
            string actionType = LocalizeActionType(action.ActionType);
            // Capitalizes only the first character, e.g. "deletion" becomes "Deletion". An empty
            // resource text makes First() throw.
            actionType = actionType.First().ToString().ToUpper() + actionType.Substring(1);
            TimeTableEntry stampOfAction = SingletonBusinessFacade.Instance.DatabaseClient.GetTimeStampByID(action.TimeTableEntryID);
            User userOfAction = SingletonBusinessFacade.Instance.GetUserByID(action.ActionInitiatedUserID);

            switch (action.ActionType)
            {
                // Start and comment actions produce no desktop prompt text.
                case TimeTableActionTypes.TimeStart:
                case TimeTableActionTypes.Comment:
                    return string.Empty;

                case TimeTableActionTypes.RestrictedEntry:
                    return string.Format(ResourceGetter.Get("Template_ActionInfo_RestrictedEntry"), actionType, LocalizeTimeStampForDesktopPrompt(stampOfAction), LocalizeUser(userOfAction));

                case TimeTableActionTypes.InitiatedEntry:
                    return string.Format(ResourceGetter.Get("Template_ActionInfo_ManualEntry"), actionType, LocalizeTimeStampForDesktopPrompt(stampOfAction), LocalizeUser(userOfAction));

                case TimeTableActionTypes.Correction:
                    // Correction requires both OldEntryValue and NewEntryValue to hold a
                    // DateTimeOffset, or the casts throw. The new value appears twice: inside the
                    // moved line and on its own in the general "g" format.
                    return string.Format(ResourceGetter.Get("Template_ActionInfo_Correction"), actionType, LocalizeTimeStampMoveForDesktopPrompt(stampOfAction, (DateTimeOffset)action.OldEntryValue, (DateTimeOffset)action.NewEntryValue), ((DateTimeOffset)action.NewEntryValue).DateTime.ToString("g"), LocalizeUser(userOfAction));

                case TimeTableActionTypes.Deletion:
                    return string.Format(ResourceGetter.Get("Template_ActionInfo_Deletion"), actionType, LocalizeTimeStampForDesktopPrompt(stampOfAction), LocalizeUser(userOfAction));

                // Action types without a case here throw. A new enum member needs its own case in
                // this method and in LocalizeActionForMail.
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Lokalisiert eine Aktion für EMail
        /// </summary>
        /// <param name="action">Das Aktionsobjekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeActionForMail(TimeTableAction action)
        {
            string actionType = LocalizeActionType(action.ActionType);
            actionType = actionType.First().ToString().ToUpper() + actionType.Substring(1);
            TimeTableEntry stampOfAction = SingletonBusinessFacade.Instance.DatabaseClient.GetTimeStampByID(action.TimeTableEntryID);
            User userOfAction = SingletonBusinessFacade.Instance.GetUserByID(action.ActionInitiatedUserID);

            switch (action.ActionType)
            {
                // Unlike the desktop variant, start actions throw instead of returning an empty
                // string. Callers building mails must leave them out beforehand.
                case TimeTableActionTypes.TimeStart:
                    AppLogManager.Info("Mail sending not supported for time panel entries!");
                    throw new ArgumentException("Mail sending not supported for time panel entries!");

                case TimeTableActionTypes.Comment:
                    // Comment mails show the stamp's own comment, not the comment stored on the
                    // action.
                    return string.Format(ResourceGetter.Get("Template_Mail_ActionInfo_Comment"), LocalizeTimeStampForMail(stampOfAction), LocalizeUser(userOfAction), stampOfAction.Comment);


                case TimeTableActionTypes.RestrictedEntry:
                    return string.Format(ResourceGetter.Get("Template_Mail_ActionInfo_RestrictedEntry"), actionType, LocalizeTimeStampForMail(stampOfAction), LocalizeUser(userOfAction));

                case TimeTableActionTypes.InitiatedEntry:
                    return string.Format(ResourceGetter.Get("Template_Mail_ActionInfo_ManualEntry"), actionType, LocalizeTimeStampForMail(stampOfAction), LocalizeUser(userOfAction));

                case TimeTableActionTypes.Correction:
                    return string.Format(ResourceGetter.Get("Template_Mail_ActionInfo_Correction"), actionType, LocalizeTimeStampMoveForMail(stampOfAction, (DateTimeOffset)action.OldEntryValue, (DateTimeOffset)action.NewEntryValue), ((DateTimeOffset)action.NewEntryValue).DateTime.ToString("g"), LocalizeUser(userOfAction));


                case TimeTableActionTypes.Deletion:
                    return string.Format(ResourceGetter.Get("Template_Mail_ActionInfo_Deletion"), actionType, LocalizeTimeStampForMail(stampOfAction), LocalizeUser(userOfAction));

                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Lokalisiert einen Korrekturkommentar als Template für Mail
        /// </summary>
        /// <param name="messageAction">Das Aktionsobjekt</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeCorrectionCommentForMail(TimeTableAction messageAction)
        {
            if (!String.IsNullOrWhiteSpace(messageAction.Comment))
            {
                return string.Format(ResourceGetter.Get("Template_Frame_Correction_Comment"), messageAction.Comment);
            }

            return string.Empty;
        }

        /// <summary>
        /// Lokalisiert einen TimeTable Day Issue Type
        /// </summary>
        /// <param name="issue">Der Issue-Type</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeDayIssueType(TimeTableDayIssue issue)
        {
            string typeTemplate = "Enum_Zeiterfassung.Data.TimeTableDayIssue." + issue.ToString();
            return ResourceGetter.Get(typeTemplate);
        }

        /// <summary>
        /// Lokalisiert eine Day Issue Meldung für EMail
        /// </summary>
        /// <param name="issue">Der Issue-Type</param>
        /// <param name="date">Das Datum des Issues</param>
        /// <param name="user">Der Benutzer</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeDayIssueInfo(TimeTableDayIssue issue, DateTime date, User user)
        {
            return string.Format(ResourceGetter.Get("Template_Mail_DayIssueNotification"), LocalizeDayIssueType(issue), LocalizeAtUser(user), date.ToShortDateString());
        }

        /// <summary>
        /// Lokalisiert den Mailtext für eine Entry-/Corrections-relative Meldung
        /// </summary>
        /// <param name="message">Der Mailobjekt "vom Server"</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeEntryRelatedMail(TimeTableMessage message)
        {
            // Accepts only messages linked to a stamp action that carry an action ID. Anything
            // else is logged and rejected.
            if (message.LinkedObject.Type != MessageLinkedObjectType.MessageFromStampAction || !message.LinkedObject.StampActionID.HasValue)
            {
                AppLogManager.Info("Only for entry action messages");
                throw new ArgumentException("Only for entry action messages");
            }

            TimeTableAction action = SingletonBusinessFacade.Instance.GetTimeTableAction(message.LinkedObject.StampActionID.Value);

            string templateKey = null;
            User changedBy = null;
            switch (message.Type)
            {
                // Requests name the initiating user. Approval, rejection and direct information
                // name the deciding user.
                case MessageType.StampActionRequest:
                    templateKey = "Template_Mail_Entry_Action_Request";
                    changedBy = SingletonBusinessFacade.Instance.GetUserByID(action.ActionInitiatedUserID);
                    break;
                case MessageType.StampActionApproval:
                    templateKey = "Template_Mail_Entry_Action_Approval";
                    changedBy = SingletonBusinessFacade.Instance.GetUserByID(action.ActionDecidedUserID);
                    break;
                case MessageType.StampActionRejection:
                    templateKey = "Template_Mail_Entry_Action_Rejection";
                    changedBy = SingletonBusinessFacade.Instance.GetUserByID(action.ActionDecidedUserID);
                    break;
                case MessageType.StampActionInformation:
                    templateKey = "Template_Mail_Entry_Action_Direct";
                    changedBy = SingletonBusinessFacade.Instance.GetUserByID(action.ActionDecidedUserID);
                    break;
                default:
                    throw new NotImplementedException();
            }

            // Template arguments are: {0} the user, {1} the display time, {2} the action text, and
            // {3} the correction comment or an empty string. DisplayDateTime must hold a value for
            // the cast.
            return string.Format(ResourceGetter.Get(templateKey), LocalizeUser(changedBy), LocalizeDateTimeCustom((DateTimeOffset)action.DisplayDateTime), LocalizeActionForMail(action), LocalizeCorrectionCommentForMail(action));
        }

        /// <summary>
        /// Lokalisiert den Mailtext für eine Day-Issue-relative Meldung
        /// </summary>
        /// <param name="message">Der Mailobjekt "vom Server"</param>
        /// <param name="issueUser">Der Benutzer, für dem das Issue besteht</param> 
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeDayIssueRelatedMail(TimeTableMessage message, User issueUser)
        {
            // Only the link type is checked here. LinkedDate must still hold a value for the cast
            // below.
            if (message.LinkedObject.Type != MessageLinkedObjectType.MessageFromDayIssue)
            {
                AppLogManager.Info("Only for day issue messages");
                throw new ArgumentException("Only for day issue messages");
            }

            // Date drops the time part before the short date is formatted. The issue user comes
            // from the caller rather than from a lookup.
            return LocalizeDayIssueInfo(message.LinkedObject.DayIssue, ((DateTimeOffset)message.LinkedObject.LinkedDate).Date, issueUser);
        }


        /// <summary>
        /// Lokalisiert eine Netto Zeit Meldung.
        /// </summary>
        /// <param name="von">Das Anfang-Datum.</param>
        /// <param name="bis">Das End-Datum.</param>
        /// <returns>Die lokalisierte Form</returns>
        public string LocalizeNettoZeitMessage(DateTimeOffset von, DateTimeOffset bis)
        {

            string retMsg;
            // Without a ResourceGetter, the fixed German text in the else branch is used.
            if (ResourceGetter != null)
            {

                // Any exception from the resource lookup or from formatting falls back to a fixed
                // German text with the same two dates.
                try
                {
                    retMsg = string.Format(ResourceGetter.Get("MsgNettoZeitIstDefiniertMitVonBis"), LocalizeDateTimeCustom(von), LocalizeDateTimeCustom(bis));
                }
                catch
                {
                    string msg = "Abgelehnt!NettoZeit ist definiert(von {0} bis {1}).";
                    // The fallback shows the short date and short time in the current culture,
                    // followed by "Uhr".
                    string vonStr = von.DateTime.ToShortDateString() + " " + von.DateTime.ToShortTimeString() + " Uhr";
                    string bisStr = bis.DateTime.ToShortDateString() + " " + bis.DateTime.ToShortTimeString() + " Uhr";
                    retMsg = string.Format(msg, vonStr, bisStr);

                }
            }
            else
            {
                string msg = "Abgelehnt! NettoZeit ist definiert(von {0} bis {1}).";
                string vonStr = von.DateTime.ToShortDateString() + " " + von.DateTime.ToShortTimeString() + " Uhr";
                string bisStr = bis.DateTime.ToShortDateString() + " " + bis.DateTime.ToShortTimeString() + " Uhr";
                retMsg = string.Format(msg, vonStr, bisStr);

            }

            return retMsg;
        }



        #endregion
    }

}
