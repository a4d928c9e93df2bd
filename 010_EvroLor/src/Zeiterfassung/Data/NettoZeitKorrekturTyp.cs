namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Null is 0 and means no correction; Von is 1 and Bis is 2.
    /// </summary>
    public enum NettoZeitKorrekturTyp
    {
        Null = 0, Von, Bis,
        // Names the callers use; one named here after an existing member is another name for its value.
        Keine = Null,
        NONE = Null,
        Undefined = Null,
        Unset = Null,
        KeinKorrekturTyp = Null,
        VonKorrektur = Von,
        BisKorrektur = Bis,
        Start = Von,
        Stop = Bis,
        // Further names the callers use, each with a value of its own.
        ERFASST = 3,
        NichtAngepasst = 4,
        NoMaxArbeitszeit = 5,
        NettoMaxArbeitszeitAdd = 6,
        NettoMaxArbeitszeitDef = 7,
        VorhergehendeZeitUmSekundeErhoet = 8,
    }
}
