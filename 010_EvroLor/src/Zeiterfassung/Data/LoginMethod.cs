using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Values are implicit from 0 in declaration order; Admin is 0 and the default.
    /// </summary>
    public enum LoginMethod
    {
        Admin,
        NamePasswort,
        ActiveDirectory,
        ISOCard,
        // Names the callers use; one named here after an existing member is another name for its value.
        Manual = NamePasswort,
        UserAdmin = Admin,
        WindowsUser = ActiveDirectory,
    }


}
