namespace Evrolor.Common.Core
{
    /// <summary>
    /// The values start at 10 rather than 0, so default(BerichtLang) is not a defined member.
    /// </summary>
    public enum BerichtLang
    {
        TxtNurAnwesendAbwesendSichtbar = 10,
        // Further names the callers use, each with a value of its own.
        HESITANTSECURITYREASONS,
    }
}
