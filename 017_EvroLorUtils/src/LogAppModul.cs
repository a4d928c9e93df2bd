namespace EvroLor.Utils
{
    /// <summary>
    /// The part of the program a log line comes from. AppLogManager writes the name into every
    /// line; None and Undefined let the line carry AppLogManager.AppModul instead.
    /// VB callers ignore case, so no two members may differ in case only.
    /// </summary>
    public enum LogAppModul
    {
        None = 0,
        Undefined,
        Unknown,
        General,
        Core,
        CoreLib,
        Data,
        Server,
        Users,
        AbsenceManager,
        AbsenceManagement,
        ZeitErfassung,
        ZeiterfassungDesktop,
        ZeiterfassungMvc,
        ZEL,
        ZE,
        ZA_UM4,
        Wawi_Sync
    }
}
