namespace Evrolor.Zeiterfassung.Data.Overtime
{
    /// <summary>
    /// Whether an overtime carry-over may be saved, and why not.
    /// </summary>
    public class UebertragSpeicherbarStatus
    {
        public bool Erfolgreich { get; set; }
        public UebertragSpeicherbarStatusFehler Fehler { get; set; }
    }
}
