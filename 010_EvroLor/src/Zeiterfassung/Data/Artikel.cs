namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// A time type as the ERP sees it: the booking type with its article number and ERP id.
    /// </summary>
    public class Artikel : TimeTableType
    {
        public long WawiID { get; set; }
        public string ArtikelNummer { get; set; }
    }
}
