/*
 * The values 0, 1 and 2 follow declared order, so default(SchichtStatus) is Undefiniert.
 */
namespace Evrolor.Common.Core
{
    public enum SchichtStatus
    {
        [System.ComponentModel.Description("SchichtUndefiniert")]
        Undefiniert,

        [System.ComponentModel.Description("SchichtAktiv")]
        Aktiv,

        [System.ComponentModel.Description("SchichtInaktiv")]
        Inaktiv
    }
}
