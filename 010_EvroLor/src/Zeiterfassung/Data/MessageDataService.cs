using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data.ServiceErrors;
using Evrolor.Zeiterfassung.Data.Interfaces;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Values are implicit, so the order of these two entries defines their numbers.
    /// </summary>
    public enum MessageError
    {
        smtpMail_IsEmpty,
        smtpName_IsEmpty
    }

    /// <summary>
    /// Leading digit groups the kind: 1xx information, 2xx actions, 3xx issues; keep new values
    /// inside their band.
    /// </summary>
    public enum MessageType
    {
        None = 0,

        Test = 1,

        Information = 111,
        ActionDirect = 211,
        ActionRequest = 212,
        ActionApproval = 213,
        ActionRejection = 214,

        IssueEntry = 311,
        IssueDay = 312,
        // Names the callers use; one named here after an existing member is another name for its value.
        Undefined = None,
        StampActionInformation = ActionDirect,
        ZE_MSG_CORRECTION_INFO = ActionDirect,
        StampActionRequest = ActionRequest,
        ZE_MSG_CORRECTION_REQUEST = ActionRequest,
        StampActionApproval = ActionApproval,
        ZE_MSG_CORRECTION_ACCEPTED = ActionApproval,
        StampActionRejection = ActionRejection,
        ZE_MSG_CORRECTION_REJECTED = ActionRejection,
        BOOKING_ISSUE_FOUND = IssueEntry,
        ZE_MSG_ISSUE_REPORTED = IssueEntry,
        ZE_MSG_DAY_ISSUE_REPORTED = IssueDay,
        // Further names the callers use, each with a value of its own.
        MessageToUsersShortterm = 411,
    }

    /// <summary>
    /// Bands: 1x information, 2x warnings, 11x requests, 21x critical; the last digit grades
    /// urgency within a band.
    /// </summary>
    public enum MessageUrgencyLevel
    {
        None = 0,

        TestLowPriority = 1,
        TestHighPriority = 2,

        SilentInformation = 11,
        DeferredInformation = 12,
        ImmediateInformation = 13,

        SilentWarning = 21,
        DeferredWarning = 22,
        ImmediateWarning = 23,

        StandardRequest = 112,
        PriorityRequest = 113,

        Critical = 211,
        SystemCritical = 212,
        // Names the callers use; one named here after an existing member is another name for its value.
        ZE_MSG_URGENCY_LOW = SilentInformation,
        ZE_MSG_URGENCY_MEDIUM = DeferredInformation,
        NORMAL = DeferredInformation,
        ZE_MSG_URGENCY_HIGH = ImmediateInformation,
        HIGH = ImmediateInformation,
        ZE_MSG_URGENCY_ISSUE = DeferredWarning,
        ZE_MSG_URGENCY_IMMEDIATE = ImmediateWarning,
        ZE_MSG_URGENCY_CONFIRM = StandardRequest,
        ZE_MSG_URGENCY_WORKFLOW = PriorityRequest,
        // Further names the callers use, each with a value of its own.
        ZE_MSG_URGENCY_WORKFLOW2 = 114,
    }

    /// <summary>
    /// Gaps separate single targets (1x), org units (2x) and leader lookups (11x).
    /// </summary>
    public enum MessagePartyType
    {
        System = 1,
        Admins = 2,
        User = 11,
        OrgUnit = 21,
        AllLeadersForUser = 111,
        FirstLeaderForUser = 112,
        // Names the callers use; one named here after an existing member is another name for its value.
        LONGTERM_ALL_LEADERS = AllLeadersForUser,
        LONGTERM_ALL_FIRST_LEADERS = FirstLeaderForUser,
        LONGTERM_SELECTED_USERS = User,
    }

    /// <summary>
    /// Hundreds group the linked object: 1xx stamp or day records, 2xx month records.
    /// </summary>
    public enum MessageLinkedObjectType
    {
        None = 0,

        User = 11,

        StampAction = 111,
        StampIssue = 121,
        DayIssue = 122,

        MonthEndEntry = 211,
        MonthReport = 221,
        // Names the callers use; one named here after an existing member is another name for its value.
        TimeTableAction = StampAction,
        MessageFromStampAction = StampAction,
        MessageFromDayIssue = DayIssue,
        // Further names the callers use, each with a value of its own.
        TimeStamp = 101,


    }
}
