/*
 * A two-way choice with implicit values 0 and 1; Zahlung is the default.
 */
namespace Evrolor.Common.Core.Zeiterfassung
{
    public enum ZahlungOderFreizeitType
    {
        Zahlung,
        Freizeitsausgleich
    }
}
