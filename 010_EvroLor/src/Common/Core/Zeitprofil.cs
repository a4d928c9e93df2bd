using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// A time profile (shift pattern): working times per week day, the pause and the duration in
    /// minutes; usable as a context (KtxTyp Zeitprofil).
    /// </summary>
    public class Zeitprofil : IKontext
    {
        public ulong ZeitprofilId { get; set; }
        public ulong KtxId { get; set; }
        public KontextTyp KtxTyp { get; set; } = KontextTyp.Zeitprofil;
        public string Bezeichnung { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Kommentar { get; set; }
        public bool Aktiv { get; set; }
        public bool Arbeitszeit { get; set; }
        public bool VorrangFeiertage { get; set; }
        public bool VorrangSonntag { get; set; }
        public UhrzeitPaar AZMontag { get; set; }
        public UhrzeitPaar AZDienstag { get; set; }
        public UhrzeitPaar AZMittwoch { get; set; }
        public UhrzeitPaar AZDonnerstag { get; set; }
        public UhrzeitPaar AZFreitag { get; set; }
        public UhrzeitPaar AZSamstag { get; set; }
        public UhrzeitPaar AZSonntag { get; set; }
        public UhrzeitPaar Pause { get; set; }
        public int Dauer { get; set; }
    }
}
