/*
 * Declares an internal class with only an empty parameterless constructor and no state.
 */
namespace Evrolor.Zeiterfassung.Logic
{
    class CurrentMitarbeiterDaten
    {
        public CurrentMitarbeiterDaten()
        {
        }
    }
}
