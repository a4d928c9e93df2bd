/*
 * Carries a success flag, a Zeitbuchung and an AutoWorktimeStatusFehler value as plain settable
 * properties.
 */
namespace Evrolor.Zeiterfassung.Data
{
    public class AutoWorktimeStatus
    {

        public bool Erfolgreich { get; set; }


        public Zeitbuchung Zeitbuchung { get; set; }


        public AutoWorktimeStatusFehler Fehler { get; set; }
    }
}
