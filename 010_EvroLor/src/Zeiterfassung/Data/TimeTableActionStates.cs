using EvroLor.Utils;


namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Final states sit below 10, pending at 11 and approvals in the 2x band.
    /// </summary>
    public enum TimeTableActionStates
    {
        Executed = 0,
        Rejected = 1,
        CancelledByRequester = 2,

        Pending = 11,

        ApprovedAL = 21,
        ApprovedHR = 22,
        // Names the callers use; one named here after an existing member is another name for its value.
        PENDING = Pending,
        PendingApproval = Pending,
        AwaitingApproval = Pending,
        Approved = ApprovedAL,
        ClosedExecuted = Executed,
        CanceledByInitiatingUser = CancelledByRequester,
        Created = 3,
        NEW = Created,
        Open = 4,
        PendingIn = 12,
        RECIVED = 5,
        ZE_ACTION_STATE_MGTREQ = 13,
}
}
