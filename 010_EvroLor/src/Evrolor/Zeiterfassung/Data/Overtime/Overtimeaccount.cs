namespace Evrolor.Zeiterfassung.Data.Overtime
{
    /// <summary>
    /// Pairs an account type with its display label for lists and forms.
    /// </summary>
    public class UeberstundenkontoTypEintrag
    {
        public UeberstundenkontoTypEintrag(UeberstundenkontoTyp typ, string bezeichnung)
        {
            Typ = typ;
            Bezeichnung = bezeichnung;
        }

        public UeberstundenkontoTyp Typ { get; set; }
        public string Bezeichnung { get; set; }
    }

    public enum UeberstundenkontoTyp
    {
        /// <summary>
        /// Standard is 0 and no member has value 1, so casting 1 gives an unnamed value.
        /// </summary>
        Standard,
        Arbeitszeit = 2,
        Urlaub = 3,
        // Names the callers use; one named here after an existing member is another name for its value.
        Standardkonto = Standard,
        UeberstundenkontoTyp_Standard = Standard,
        FR_GELEISTETE_UEBERSTUNDEN = Standard,
    }
}
