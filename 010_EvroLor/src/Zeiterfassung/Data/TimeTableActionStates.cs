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

        // Further states the callers use, each with a value of its own.
        Created = 3,
        RECIVED = 5,
        PendingIn = 12,

        // Names the callers use; one named here after an existing member is another name for its value.
        PENDING = Pending,
        PendingApproval = Pending,
        AwaitingApproval = Pending,
        Open = Pending,
        ZE_ACTION_STATE_MGTREQ = Pending,
        Approved = Executed,
        ClosedExecuted = Executed,
        CanceledByInitiatingUser = CancelledByRequester,
        NEW = Created
    }
}
