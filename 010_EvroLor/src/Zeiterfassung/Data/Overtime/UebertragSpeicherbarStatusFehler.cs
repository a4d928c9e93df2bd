namespace Evrolor.Zeiterfassung.Data.Overtime
{
   

    /// <summary>
    /// Keine is 0 and means the carry-over can be saved; SonstigeFehler is the catch-all.
    /// </summary>
    public enum UebertragSpeicherbarStatusFehler
    {
        Keine = 0,
        ZeiterfassungNichtAktiv = 1,
        EintrittsdatumNachZeiterfassungAktivierung = 2,
        EsBestehenBereitsAbschluesse = 3,
        Berechtigungsproblem = 4,
        SonstigeFehler = 5,
        // Names the callers use; one named here after an existing member is another name for its value.
        ZEGlobalDeaktiv = ZeiterfassungNichtAktiv,
        MitarbeiterBeginntErstNachZRGestartet = EintrittsdatumNachZeiterfassungAktivierung,
        AngemeldeterMitarbeiterDarfNichtUberstundenSpeichern = Berechtigungsproblem,
    }

}
