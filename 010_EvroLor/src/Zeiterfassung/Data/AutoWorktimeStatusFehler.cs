namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Keine is 0 for success; other values name why no automatic booking was made.
    /// </summary>
    public enum AutoWorktimeStatusFehler
    {
        Keine = 0,
        BuchungBereitsExistiert = 1,
        KeineDefinitionFuerTag = 2,
        SonstigeFehler = 3,
        // Names the callers use; one named here after an existing member is another name for its value.
        Alles_supi = Keine,
        KEIN_FEHLER = Keine,
        BereitsZeitenAufDemTag = BuchungBereitsExistiert,
        VORHANDENE_EINTRAEGE = BuchungBereitsExistiert,
        KeineDayprofiltemplateGefunden = KeineDefinitionFuerTag,
        KEIN_TAGESPLAN = KeineDefinitionFuerTag,
        SONSTIGE_VERARBEITUNGSFEHLER = SonstigeFehler,
        // Further names the callers use, each with a value of its own.
        ZeitbeginnKonnteNichtGesetztWerden = 4,
    }
}
