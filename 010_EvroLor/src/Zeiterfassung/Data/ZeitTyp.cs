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
    }
}
