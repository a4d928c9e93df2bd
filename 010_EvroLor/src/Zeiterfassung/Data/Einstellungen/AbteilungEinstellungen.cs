namespace Evrolor.Zeiterfassung.Data.Einstellungen
{
    /// <summary>
    /// The settings of a department: the common ones plus the net-time window per week day
    /// (decimal hours, null when not set) and the texts shown at its start and end.
    /// </summary>
    public class AbteilungEinstellungen : GemeinsamenEinstellungen
    {
        public AbteilungEinstellungen()
        {
        }

        public AbteilungEinstellungen(GemeinsamenEinstellungen gemeinsame) : base(gemeinsame)
        {
        }

        public double? NettoZeitVon_MO { get; set; }
        public double? NettoZeitBis_MO { get; set; }
        public double? NettoZeitVon_DI { get; set; }
        public double? NettoZeitBis_DI { get; set; }
        public double? NettoZeitVon_MI { get; set; }
        public double? NettoZeitBis_MI { get; set; }
        public double? NettoZeitVon_DO { get; set; }
        public double? NettoZeitBis_DO { get; set; }
        public double? NettoZeitVon_FR { get; set; }
        public double? NettoZeitBis_FR { get; set; }
        public double? NettoZeitVon_SA { get; set; }
        public double? NettoZeitBis_SA { get; set; }
        public double? NettoZeitVon_SO { get; set; }
        public double? NettoZeitBis_SO { get; set; }

        public string AnfangsZeitText { get; set; }
        public string EndeZeitText { get; set; }
    }
}
