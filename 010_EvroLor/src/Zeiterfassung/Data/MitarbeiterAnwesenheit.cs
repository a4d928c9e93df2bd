/*
 * Extends Mitarbeiter with an Anwesend flag and an AbteilungName text, both plain settable
 * properties.
 */
namespace Evrolor.Zeiterfassung.Data
{
    public class MitarbeiterAnwesenheit : Mitarbeiter
    {
        public bool Anwesend
        {
            get;set;
        }

        public string AbteilungName
        {
        get;set;
        }
    }
}
