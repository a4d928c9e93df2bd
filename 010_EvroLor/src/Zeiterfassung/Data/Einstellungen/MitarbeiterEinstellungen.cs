using System;

namespace Evrolor.Zeiterfassung.Data.Einstellungen
{
    /// <summary>
    /// The settings of an employee: the common ones plus the employee's own flags.
    /// </summary>
    public class MitarbeiterEinstellungen : GemeinsamenEinstellungen
    {
        public MitarbeiterEinstellungen()
        {
        }

        public MitarbeiterEinstellungen(GemeinsamenEinstellungen gemeinsame) : base(gemeinsame)
        {
        }

        public bool NettoZeitAktiv { get; set; }

        /// <summary>
        /// Surcharges for this employee; null follows the global setting.
        /// </summary>
        public bool? ZuschlagAktivMA { get; set; }

        public bool KeineZeitBuchungen { get; set; }
        public bool Jugendlicher { get; set; }
        public bool Mutter { get; set; }
        public bool Sozialversicherungspflicht { get; set; }
        public bool Mindestlohnpflicht { get; set; }
        public bool Kleinstarbeitnehmer { get; set; }
        public bool KernArbeitszeit_MailSenden { get; set; }
        public DateTimeOffset LetzteLangfristigePruefung { get; set; }
    }
}
