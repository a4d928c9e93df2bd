using System;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// A time profile as a member of a shift group, valid from GueltigVon to GueltigBis (open
    /// when null). Id is the membership's own id.
    /// </summary>
    public class Schicht : Zeitprofil, IGruppenKontext
    {
        /// <summary>
        /// Copies the time profile.
        /// </summary>
        public Schicht(Zeitprofil zeitprofil)
        {
            ZeitprofilId = zeitprofil.ZeitprofilId;
            KtxId = zeitprofil.KtxId;
            KtxTyp = zeitprofil.KtxTyp;
            Bezeichnung = zeitprofil.Bezeichnung;
            Kurzbezeichnung = zeitprofil.Kurzbezeichnung;
            Kommentar = zeitprofil.Kommentar;
            Arbeitszeit = zeitprofil.Arbeitszeit;
            VorrangFeiertage = zeitprofil.VorrangFeiertage;
            VorrangSonntag = zeitprofil.VorrangSonntag;
            AZMontag = zeitprofil.AZMontag;
            AZDienstag = zeitprofil.AZDienstag;
            AZMittwoch = zeitprofil.AZMittwoch;
            AZDonnerstag = zeitprofil.AZDonnerstag;
            AZFreitag = zeitprofil.AZFreitag;
            AZSamstag = zeitprofil.AZSamstag;
            AZSonntag = zeitprofil.AZSonntag;
            Pause = zeitprofil.Pause;
            Dauer = zeitprofil.Dauer;
        }

        public ulong Id { get; set; }
        public ulong GruppeId { get; set; }
        public DateTimeOffset GueltigVon { get; set; }
        public DateTimeOffset? GueltigBis { get; set; }
        public int vFarbe { get; set; }
        public int hFarbe { get; set; }
    }
}
