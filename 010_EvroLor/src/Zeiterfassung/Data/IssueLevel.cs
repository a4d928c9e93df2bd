using EvroLor.Utils;


namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Severity rises from None to SystemError; Other at 6 is a catch-all, not the most severe.
    /// </summary>
    public enum IssueLevel
    {
        None = 0,

        Information = 1,

        // Other cases than we have to deny, but will show an warning to the user
        BusinessWarning = 2,

        // Critical issues that prohibit a required action
        BusinessError = 3,

        // Conditions that require user action
        SystemWarning = 4,

        // System failures that require user action or technical support
        SystemError = 5,

        // All other cases
        Other = 6,
        // Names the callers use; one named here after an existing member is another name for its value.
        Error = BusinessError,
    }
}
