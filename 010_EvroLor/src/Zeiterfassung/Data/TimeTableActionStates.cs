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
        ApprovedHR = 22
    }
}
