using System;

namespace Evrolor.Zeiterfassung.Data.WawiSync
{
    /// <summary>
    /// A booked time span as exported to the ERP for billing, with the billing state the ERP
    /// reports back (the abgerechnet* values, null while not billed).
    /// </summary>
    public class ZeitbuchungWawi
    {
        public ulong id { get; set; }
        public long timeAbrechnungId { get; set; }
        public ulong vonId { get; set; }
        public DateTimeOffset von { get; set; }
        public ulong bisId { get; set; }
        public DateTimeOffset bis { get; set; }
        public ulong mitarbeiterId { get; set; }
        public string mitarbeiter { get; set; }
        public int zeittypId { get; set; }
        public int projektId { get; set; }
        public ulong kundeId { get; set; }
        public string kommentar { get; set; }
        public ulong wawiIdArtikel { get; set; }
        public ulong wawiIdKunde { get; set; }
        public bool abgerechnet { get; set; }
        public int? abgerechnetTyp { get; set; }
        public int? abgerechnetKonto { get; set; }
        public int? abgerechnetPositionId { get; set; }
        public int? abgerechnetBelegId { get; set; }
        public DateTime? abgerechnetDatum { get; set; }
    }
}
