/*
 * Members take the values 0 to 7 in declared order, so the default value equals
 * NettoZeitCalculationAbgeschlossen.
 */
namespace Evrolor.Common.Core
{
    public enum NettoZeitCalculationStatus
    {
        NettoZeitCalculationAbgeschlossen,
        NettoZeitCalculationBraucheEsNicht,
        IsNotZEAktiv,
        IsNotNettoZeitAktiv,
        EsHatKeinEincheck,
        IsNotCompletedBuchnung,
        NettoZeitDatumIsNotSet,
        SonstigeFehler
    }
}
