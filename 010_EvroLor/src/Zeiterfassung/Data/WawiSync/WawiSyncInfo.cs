/*
 * Holds the outcome of one synchronisation run: lists of customers and articles, grouped by what
 * happened to each, plus counters for the time bookings. The class only carries data and does no
 * counting itself.
 */
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data.WawiSync
{
    /// <summary>
    /// What one ERP synchronisation did: the customers and articles found, new, updated and
    /// deactivated, and the counts of the bookings exported and synchronised.
    /// </summary>
    public class WawiSyncInfo
    {
        /// <summary>
        /// Each list starts empty rather than null, so a sync step can add to it and a report can
        /// count it without a null check.
        /// </summary>
        public List<Kunde> KundenWawiExportierbar { get; set; } = new List<Kunde>();
        public List<Kunde> KundenWawiNeuExportiert { get; set; } = new List<Kunde>();
        public List<Kunde> KundenWawiAktualisiert { get; set; } = new List<Kunde>();
        public List<Kunde> KundenWawiDeaktiviert { get; set; } = new List<Kunde>();

        public List<Artikel> ArtikelWawiExportierbar { get; set; } = new List<Artikel>();
        public List<Artikel> ArtikelWawiNeuExportiert { get; set; } = new List<Artikel>();
        public List<Artikel> ArtikelWawiAktualisiert { get; set; } = new List<Artikel>();
        public List<Artikel> ArtikelWawiDeaktiviert { get; set; } = new List<Artikel>();

        /// <summary>
        /// These four counts are unsigned 64-bit, unlike the int counters below, so mixing the two
        /// groups in arithmetic needs a cast.
        /// </summary>
        public ulong GesamtanzahlZeitbuchungen4Abrechnung { get; set; }
        public ulong Zeitbuchungen4AbrechnungNeu { get; set; }
        public ulong Zeitbuchungen4AbrechnungAktualisieren { get; set; }
        public ulong Zeitbuchungen4AbrechnungLoeschen { get; set; }

        public int AnzahlZeitbuchungenExportiert { get; set; }
        public int AnzahlZeitbuchungenAlsExportiertMarkiert { get; set; }
        public int AnzahlAbgerechnetSynchronisiert { get; set; }
        public int AnzahlAbgerechnetAlsSynchronisiertMarkiert { get; set; }
    }
}
