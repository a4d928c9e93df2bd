namespace EvroLor.Utils.Data.BL
{
    public static class Helpers
    {
        /// <summary>
        /// A user's level in an organisational unit; the values are the unitUserLevelID of the
        /// UnitUserLevel table (0 member, 1 assistant, 2 leader), as numbers: callers pass them
        /// where a number is taken (MITGLIED as the last argument of AbsenceManager.GetUser).
        /// </summary>
        public static class OrgUnitMemberTypes
        {
            public const int MITGLIED = (int)UserLevel.Member;
            public const int ASSISTENT = (int)UserLevel.Assistant;
            public const int CHEF = (int)UserLevel.Leader;
        }
    }
}
