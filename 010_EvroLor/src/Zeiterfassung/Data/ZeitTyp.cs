namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Id is compared with the TimeTableType ID constants to recognise pauses.
    /// </summary>
    public class ZeitTyp
    {
        public int Id { get; set; }
        public bool Abwesenheit { get; set; }
        public bool Ausserhalb { get; set; }
        public string Bezeichnung { get; set; }
        public ulong WawiId { get; set; }

        /// <summary>
        /// The reserved time type IDs: 0 is work (check-in/check-out), 1 a manual pause, 3 a
        /// flexi day (Gleittag), taken from the flexitime account.
        /// </summary>
        public enum ZEITTYP
        {
            Arbeiten = 0,
            Pause = 1,
            Gleittag = 3
        }
    }
}
