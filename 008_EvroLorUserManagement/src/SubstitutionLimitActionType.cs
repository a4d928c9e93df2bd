/*
 * Declares a three-member enum with explicit integer values 0 to 2.
 */
namespace EvroLor.UserManagement
{
    public enum SubstitutionLimitActionType
    {
        /// <summary>
        /// Zero is the enum default, so unassigned values read as None.
        /// </summary>
        None = 0,
        Warning = 1,
        Fail = 2,
    }
}
