namespace EvroLor.Utils.Data.BL
{
    public static class Helpers
    {
        /// <summary>
        /// A user's level in an organisational unit; the values are the unitUserLevelID of the
        /// UnitUserLevel table (0 member, 1 assistant, 2 leader).
        /// </summary>
        public enum OrgUnitMemberTypes
        {
            MITGLIED = 0,
            ASSISTENT = 1,
            CHEF = 2
        }
    }
}
