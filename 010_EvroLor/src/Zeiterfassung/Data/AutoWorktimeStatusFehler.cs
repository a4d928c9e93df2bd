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
        SonstigeFehler = 3
    }
}
