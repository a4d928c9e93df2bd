namespace Evrolor.Zeiterfassung.Data.Einstellungen
{
    /// <summary>
    /// The common settings of a level, and the merge of a level with the level it inherits
    /// from. The general section is Ruestzeit, the two core times and PredefinedAbsence; the
    /// overtime section is the overtime limits, the expiry, the payout and the offsetting of
    /// minus hours.
    /// </summary>
    public class GemeinsamenEinstellungen : AbstractEinstellungen
    {
        public GemeinsamenEinstellungen()
        {
        }

        /// <summary>
        /// Copies all common settings of the given ones.
        /// </summary>
        protected GemeinsamenEinstellungen(GemeinsamenEinstellungen gemeinsame)
        {
            SwitchAlgemeinEinstellungen = gemeinsame.SwitchAlgemeinEinstellungen;
            SwitchUberstundenEinstellungen = gemeinsame.SwitchUberstundenEinstellungen;
            ZeiterfassungAktiv = gemeinsame.ZeiterfassungAktiv;
            ZeiterfassungAktivSeit = gemeinsame.ZeiterfassungAktivSeit;
            PauseSettingsParent = gemeinsame.PauseSettingsParent;
            BerechnungsverfAutomPausenabzug = gemeinsame.BerechnungsverfAutomPausenabzug;
            CopyAllgemein(gemeinsame);
            CopyUeberstunden(gemeinsame);
        }

        /// <summary>
        /// Whether the pause definitions come from the level above (null: follow the level above).
        /// </summary>
        public bool? PauseSettingsParent { get; set; }

        public bool PredefinedAbsence { get; set; }
        public bool UeberstundenAuszahlen { get; set; }

        /// <summary>
        /// Takes each section whose switch is null (inherit) from the given settings of the level
        /// above; a section with a set switch keeps its values.
        /// </summary>
        public void UeberschreibeGemeinsEinstellungen(GemeinsamenEinstellungen uebergeordnete, bool? switchAlgemein, bool? switchUeberstunden)
        {
            if (switchAlgemein == null)
                CopyAllgemein(uebergeordnete);
            if (switchUeberstunden == null)
                CopyUeberstunden(uebergeordnete);
        }

        /// <summary>
        /// Takes each section whose switch is true from the given global settings.
        /// </summary>
        public void UeberschreibeGemeinsEinstellungenForGlobal(GlobaleEinstellungen globale, bool? switchAlgemein, bool? switchUeberstunden)
        {
            if (switchAlgemein == true)
                CopyAllgemein(globale);
            if (switchUeberstunden == true)
                CopyUeberstunden(globale);
        }

        private void CopyAllgemein(GemeinsamenEinstellungen source)
        {
            Ruestzeit = source.Ruestzeit;
            Kernarbeitszeit1Von = source.Kernarbeitszeit1Von;
            Kernarbeitszeit1Bis = source.Kernarbeitszeit1Bis;
            Kernarbeitszeit2Von = source.Kernarbeitszeit2Von;
            Kernarbeitszeit2Bis = source.Kernarbeitszeit2Bis;
            PredefinedAbsence = source.PredefinedAbsence;
        }

        private void CopyUeberstunden(GemeinsamenEinstellungen source)
        {
            UeberstundenMonatMax = source.UeberstundenMonatMax;
            UeberstundenVerfall = source.UeberstundenVerfall;
            UeberstundenkontoMax = source.UeberstundenkontoMax;
            UeberstundenAuszahlen = source.UeberstundenAuszahlen;
            MinusstundenVerrechnen = source.MinusstundenVerrechnen;
        }
    }
}
