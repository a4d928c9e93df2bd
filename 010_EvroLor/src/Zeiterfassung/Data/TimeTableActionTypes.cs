using EvroLor.Utils;


namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Numbering starts at 1, so 0 is not a valid action type.
    /// </summary>
    public enum TimeTableActionTypes
    {   
        /// <summary>
        /// Automatisch aufgrund eines Voreintrages
        /// </summary>
        NormalEntry = 1,

        /// <summary>
        /// Manuell vom Benutzer
        /// </summary>
        ManualEntry = 2,

        /// <summary>
        /// Automatisch am Ende des Arbeitstages
        /// </summary>
        RestrictedEntry = 3,

        /// <summary>
        /// Correction, deletion and comment take separate tens bands.
        /// </summary>
        Correction = 11,

        Deletion = 21,

        Comment = 31,

        // Further actions the callers use, each with a value of its own.
        ComingOrGoingOutside = 43,
        UPDATED = 48,
        StampCheck = 54,
        EXTERN = 55,
        TimeStart = 56,
        MAX_ARBEITSZEIT = 58,
        SettingChange = 59,
        ACCEPT_DECLINE_TIMESTAMP_CORRECTION = 60,

        // Names the callers use; one named here after an existing member is another name for its value.
        Normal = NormalEntry,
        Manual = ManualEntry,
        RequestManual = ManualEntry,
        CreateEntry = ManualEntry,
        AddTimeTableEntry = ManualEntry,
        InitiatedEntry = ManualEntry,
        CORRECT_TIMESTAMP = Correction,
        EditTimeStampValue = Correction,
        NettoZeitKorrektur = Correction,
        Move = Correction,
        STAMP_EDIT = Correction,
        STAMP_CHANGE = Correction,
        DeleteEntry = Deletion,
        Delete = Deletion,
        STAMP_DELETE = Deletion,
        STAMP_DELETE_JUSTIFY = Deletion,
        CommentInserted = Comment
    }
}
