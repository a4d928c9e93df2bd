namespace Evrolor.Zeiterfassung
{
    /// <summary>
    /// A time-recording user's gender, with the values of EvroLor.UserManagement.Gender
    /// (unknown, male, female).
    /// </summary>
    public enum Gender
    {
        None = 0,
        Male = 1,
        Female = 2
    }
}
