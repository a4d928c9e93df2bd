namespace EvroLor.Utils
{
    /// <summary>
    /// A user's level in an organisational unit, the unitUserLevelID of the UnitUserLevel table;
    /// a byte, as the level columns are TinyInt.
    /// </summary>
    public enum UserLevel : byte
    {
        Member = 0,
        Assistant = 1,
        Leader = 2
    }

    /// <summary>
    /// The nesting level a user query of AbsenceManager.GetUser starts at: ALL_ENTRIES (0) loads
    /// the user's deputies one level further before they are no longer cached.
    /// </summary>
    public enum EntryQueryMode
    {
        ALL_ENTRIES = 0
    }
}
