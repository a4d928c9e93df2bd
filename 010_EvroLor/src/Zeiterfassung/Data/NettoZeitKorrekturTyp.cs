namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Null is 0 and means no correction; Von is 1 and Bis is 2.
    /// </summary>
    public enum NettoZeitKorrekturTyp
    {
        Null = 0, Von, Bis
    }
}
