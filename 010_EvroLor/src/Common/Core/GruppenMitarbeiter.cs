using System;
using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// An employee as a member of a group, valid from GueltigVon to GueltigBis (open when null).
    /// Id is the membership's own id, not the employee's.
    /// </summary>
    public class GruppenMitarbeiter : Mitarbeiter, IGruppenKontext
    {
        /// <summary>
        /// Copies the employee with its settings, departments and context.
        /// </summary>
        public GruppenMitarbeiter(Mitarbeiter mitarbeiter) : base(mitarbeiter)
        {
            KtxId = mitarbeiter.KtxId;
            KtxTyp = mitarbeiter.KtxTyp;
            AbsUser = mitarbeiter.AbsUser;
            Einstellungen = mitarbeiter.Einstellungen;
            Abteilungen = mitarbeiter.Abteilungen;
            IstHistorischeArbeitszeitAktiv = mitarbeiter.IstHistorischeArbeitszeitAktiv;
            IstMaxArbeitsZeitAktiv = mitarbeiter.IstMaxArbeitsZeitAktiv;
            IsAlias = mitarbeiter.IsAlias;
        }

        public ulong Id { get; set; }
        public ulong GruppeId { get; set; }
        public DateTimeOffset GueltigVon { get; set; }
        public DateTimeOffset? GueltigBis { get; set; }
        public bool Aktiv { get; set; }
        public int vFarbe { get; set; }
        public int hFarbe { get; set; }
    }
}
