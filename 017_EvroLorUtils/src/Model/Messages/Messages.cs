using System;
using System.Collections.Generic;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>A message (mail text) about an entry, from one user to another.</summary>
    [Serializable]
    public class UserMessage
    {
        public ulong ID { get; set; }
        public User FromUser { get; set; }
        public User ToUser { get; set; }
        public DateTime MsgDate { get; set; }
        public string Subject { get; set; } = string.Empty;
        public string Body { get; set; } = string.Empty;
        /// <summary>When the message was read; DateTime's default while unread.</summary>
        public DateTime MsgRead { get; set; }

        /// <summary>When the message was mailed; DateTime's default while not mailed.</summary>
        public DateTime MsgSentMail { get; set; }
        public CalendarEntry CalEntry { get; set; }

        /// <summary>The mail body carries links to decide on the entry.</summary>
        public bool ShowActionLinks { get; set; }

        public MessageContext MsgContext { get; set; }

        /// <summary>ID of the first entry of a series the message is about.</summary>
        public ulong firstEntryId { get; set; }
    }

    [Serializable]
    public class UserMessageList : List<UserMessage>
    {
    }

    /// <summary>Why a message was made; MessageContextPrompt asks the user back.</summary>
    public enum MessageContext
    {
        NONE = 0,
        MessageContextPrompt,
        CHECK_CALENDER_ENTRY_CHANGE_STATUS
    }

    /// <summary>
    /// A note shown to the user after an action (warning, error, question). ActionType gives its
    /// weight, dontAskTyp the kind of question the user may switch off.
    /// </summary>
    [Serializable]
    public class ActionMessageEX
    {
        public User AssociatedUser { get; set; }
        public string ShortText { get; set; } = string.Empty;
        public string LongText { get; set; } = string.Empty;
        public AType ActionType { get; set; }
        public ActionMessageTyp dontAskTyp { get; set; }
        public MessageContext MsgContext { get; set; }
        public bool IsExtendedMsg { get; set; }

        /// <summary>The text compared when the same note must not be listed twice: the long text.</summary>
        public string Message
        {
            get { return LongText; }
        }

        /// <summary>
        /// Error for a level with an error or abort flag, Warning for a warning flag, otherwise
        /// Information.
        /// </summary>
        public static AType ATypeFromWarningLevel(EntryCreationWarningLevel level)
        {
            if ((level & (EntryCreationWarningLevel.Error | EntryCreationWarningLevel.ActionAborted | EntryCreationWarningLevel.Forbidden)) != 0)
                return AType.Error;
            if ((level & (EntryCreationWarningLevel.LEVEL_1 | EntryCreationWarningLevel.WarningOnCreate)) != 0)
                return AType.Warning;
            return AType.Information;
        }
    }

    /// <summary>
    /// Weight of an action note, in rising order so that callers compare with &gt;: Information,
    /// Question, Warning, Error. Each finer kind stands with the one of the four it counts as and
    /// carries its value, so a switch over the four handles it. Names that differ only in case carry
    /// the same value (VB binds either spelling).
    /// </summary>
    public enum AType
    {
        Information = 0,
        NOTE = Information,
        Approved = Information,
        Question = 1,
        MESSAGE = Question,
        Warning = 2,
        WARNING = Warning,
        ATUserNotification = Warning,
        Bestaetigung = Warning,
        LeaveAlreadyCompleteOccupied_Warning = Warning,
        Error = 3,
        ERROR = Error,
        AufgabeBestaetigung = Error,
        LeaveAlreadyCompleteOccupied_Error = Error
    }

    /// <summary>
    /// Kinds of questions the user can answer once for all ("don't ask again"). An entry of the same type in the
    /// period (OVERLAPS_SAME_ENTRY_TYPE) is the user's own entry that already exists, which the new one replaces.
    /// </summary>
    public enum ActionMessageTyp
    {
        NONE = 0,
        ALREADY_EXISTS_OWN_ENTRY,
        OVERLAPS_SAME_ENTRY_TYPE = ALREADY_EXISTS_OWN_ENTRY,
        ALREADY_EXISTS_ENTRY,
        OVERLAPS_OTHER_ENTRY_TYPE,
        OVERLAPS_OTHER_ENTRY_TYPE_WG,
        EXEEDS_ENTRY_LIMIT,
        EntryExceedsLimit = EXEEDS_ENTRY_LIMIT,
        AbwesenheitStellCollision,
        Abwesenheit_Projektkollision,
        InformApplicantByMail,
        MaximaleAnzahlAbwesendeErreicht,
        MindestAnzahlVerfuegbareErreicht,
        Obligatorische_Anzahl_Stellvertreter,
        Urlaubsausgleich,
        UserLeavingDateConflict,
        WarningSameBookingClash,
        WarningSameBookingClashSameTyp
    }

    /// <summary>
    /// Result of the checks before an entry is created; a set of flags combined with Or.
    /// The web module's ECWL_ names and the time tracking's names are aliases of the same flags.
    /// </summary>
    [Flags]
    public enum EntryCreationWarningLevel
    {
        NONE = 0,
        ECWL_NONE = NONE,
        OK = NONE,
        NoWarning = NONE,

        LEVEL_1 = 1,
        Warning = LEVEL_1,
        WarningAllow = LEVEL_1,
        WARN_BUT_SAVEABLE = LEVEL_1,
        ECWL_WARNING = LEVEL_1,

        WarningOnCreate = 2,

        Error = 4,
        ECWL_ERROR = Error,
        HardError = Error,

        ActionAborted = 8,
        Forbidden = 16,
        NoAction = 32,
        NO_BLANKETING = 64,
        ECWL_NOCHECK = 128
    }

    /// <summary>
    /// A deputy's answer (status1..status5 columns). 0 is no answer yet; 2 is what
    /// IsDeputyApproved looks for.
    /// </summary>
    public enum DeputyStatus
    {
        Nothing = 0,
        unknownnotified = Nothing,
        DEPUTY_STANDARD = Nothing,
        NeedsApproval = 1,
        Approved = 2,
        genehmigt = Approved,
        Accepted = Approved,
        DEPUTY_APPROVED = Approved,
        Disapproved = 3,
        abgelehnt = Disapproved,
        Cancelationrequest = 4
    }

    /// <summary>Entry states compared by name with ActualStatus.</summary>
    public enum AbsenceStatus
    {
        APPROVAL,
        CANCELAPPLICATION
    }
}
