namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// A time type as the ERP sees it: an article with its number and ERP id.
    /// </summary>
    public class Artikel
    {
        public int ID { get; set; }
        public long WawiID { get; set; }
        public string Name { get; set; }
        public string ArtikelNummer { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsAbsence { get; set; }
        public bool IsOutOfOffice { get; set; }
        public int? BackColor { get; set; }
        public int? ForeColor { get; set; }
    }
}
