namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Message kinds of an action: DeleteActionInfo is the request that waits for the decision
    /// on the action (the correction request to the leader), which is settled once the action is
    /// decided or cancelled.
    /// </summary>
    public static class TimeTableMessageTypes
    {
        public const MessageType DeleteActionInfo = MessageType.ActionRequest;
    }
}
