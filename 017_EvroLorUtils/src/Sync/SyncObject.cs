namespace EvroLor.Utils
{
    /// <summary>What changed, for whom: handed to SyncManager.UpdateSyncObject after a save.</summary>
    public class SyncObject
    {
        public SyncTypEnum SyncTyp { get; set; }

        /// <summary>The user whose data changed.</summary>
        public ulong UserId { get; set; }

        /// <summary>Detail of an Application change (a ZeSyncAppTyp value).</summary>
        public int SubTyp { get; set; }
    }

    /// <summary>The kinds of change the programs announce.</summary>
    public enum SyncTypEnum
    {
        Application,
        ABSENCE,
        Event_Calendar,
        UpdateOverTimeCarriedLeave,
        AktuelleSituation,
        ResaveOvertimeShadow,
        TimeTable,
        TimeTableEntry,
        TimestampsOfEmployee,
        ZEITEN
    }

    /// <summary>Details of a SyncTypEnum.Application change.</summary>
    public enum ZeSyncAppTyp
    {
        /// <summary>A global setting changed (sent by the update settings of the desktop client).</summary>
        GlobalSettingsChanged = 1
    }
}
