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
        // Names the callers use; one named here after an existing member is another name for its value.
        Normal = NormalEntry,
        Manual = ManualEntry,
        CORRECT_TIMESTAMP = Correction,
        DeleteEntry = Deletion,
        CommentInserted = Comment,
        RequestManual = 41,
        CreateEntry = 42,
        ComingOrGoingOutside = 43,
        AddTimeTableEntry = CreateEntry,
        InitiatedEntry = 45,
        EditTimeStampValue = 46,
        Move = 47,
        UPDATED = 48,
        Delete = 49,
        STAMP_EDIT = 50,
        STAMP_CHANGE = 51,
        STAMP_DELETE = 52,
        STAMP_DELETE_JUSTIFY = 53,
        StampCheck = 54,
        EXTERN = 55,
        TimeStart = 56,
        NettoZeitKorrektur = 57,
        MAX_ARBEITSZEIT = 58,
        SettingChange = 59,
        ACCEPT_DECLINE_TIMESTAMP_CORRECTION = 60,
}
}
