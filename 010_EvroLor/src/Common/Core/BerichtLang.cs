namespace Evrolor.Common.Core
{
    /// <summary>
    /// The single value is 10 rather than 0, so default(BerichtLang) is not a defined member.
    /// </summary>
    public enum BerichtLang
    {
        TxtNurAnwesendAbwesendSichtbar = 10,
        // Names the callers use; one named here after an existing member is another name for its value.
        HESITANTSECURITYREASONS,
}
}
