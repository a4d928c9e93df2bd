/*
 * Plain data holder for a comment text with its own id, a context id and a KontextTyp.
 */
using Evrolor.Zeiterfassung.Data;


namespace Evrolor.Common.Core.Zeiterfassung
{
    public class RevKommentar
    {
        public ulong Id { get; set; }
        public string Kommentar { get; set; }
        public ulong KontextId { get; set; }
        public KontextTyp KontextTyp { get; set; }
        public RevKommentar() { }
    }
}
