namespace Evrolor.Zeiterfassung.Database
{
	/// <summary>
	/// Klasse mit sämtlichen Konstanten für den Datenbankzugriff
	/// Datenbanktabellen- und feldnamen
	/// </summary>
	public class DBConst
	{
		/// <summary>
		/// Tabelle für Einstellungen
		/// </summary>
		public const string TABLE_EINSTELLUNG = "TimeSetting";

		/// <summary>
		/// Überstundeneinstellungen der übergeordneten Einheit verwenden
		/// </summary>
		public const string EINSTELLUNG_UEBERGEORDNETE_EINSTELLUNGEN_VERWENDEN = "UebergeordnetVerwenden";

		/// <summary>
		/// Algemeine Einstellungen werden von übergeordneten Einheiten übernommen
		/// </summary>
		public const string EINSTELLUNG_UEBERGEORDNETE_EINSTELLUNGEN_ALGEMEIN = "UebergeordnetAlgemein";

		/// <summary>
		/// Auto Überstundeneinstellungen werden von übergeordneten Einheiten übernommen
		/// </summary>
		public const string EINSTELLUNG_UEBERGEORDNETE_EINSTELLUNGEN_UBERSTUNDEN = "UebergeordnetUberstunden";

		/// <summary>
		/// Maximale Überstunden
		/// </summary>
		public const string EINSTELLUNG_UEBERSTUNDEN_MAXIMAL = "UeberstundenMax";

		/// <summary>
		/// Überstundenverfall ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_UEBERSTUNDEN_VERFALL = "UeberstundenVerfall";

		/// <summary>
		/// Maximale Überstunden
		/// </summary>
		public const string EINSTELLUNG_UEBERSTUNDEN_KONTO_MAXIMAL = "UeberstundenKontoMax";

		/// <summary>
		/// Minusstunden verrechnen ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_MINUSSTUNDEN_VERRECHNEN = "MinusstundenVerrechnen";

		/// <summary>
		///aktuellen Tag im Saldo berücksichtigen ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_AKT_TAG_IM_SALDO_BERUECKSICHTIGEN = "AktTagImSaldoBeruecksichtigen";

		/// <summary>
		///gleichartige Tage im Saldo berücksichtigen (Arbeitszeitvariante - aktuelle Arbeit) ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_GLEICH_TAGE_IM_SALDO_BERUECKSICHTIGEN = "GleichTageImSaldoBeruecksichtigen";

		/// <summary>
		/// Jugendlicher ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_JUGENDLICHER = "Jugendlicher";

		/// <summary>
		/// Mutter ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_MUTTER = "Mutter";

		/// <summary>
		/// Sozialversicherungspflicht ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_SOZIALVERSICHERUNGSPFLICHT = "Sozialversicherungspflicht";

		/// <summary>
		/// Mindestlohnpflicht ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_MINDESTLOHNPFLICHT = "Mindestlohnpflicht";

		/// <summary>
		/// Kleinstarbeitnehmer ein-/ausschalten
		/// </summary>
		public const string EINSTELLUNG_KLEINSTARBEITNEHMER = "Kleinstarbeitnehmer";

		/// <summary>
		/// Rüstzeit
		/// </summary>
		public const string EINSTELLUNG_RUESTZEIT = "Ruestzeit";

		/// <summary>
		/// Flag für erste Datenbankverbindung
		/// </summary>
		public const string EINSTELLUNG_ZEITERFASSUNG_AKTIV = "ZeiterfassungAktiv";

		/// <summary>
		/// Datum der ersten Datenbankverbindung
		/// </summary>
		public const string EINSTELLUNG_ZEITERFASSUNG_AKTIV_SEIT = "ZeiterfassungAktivSeit";

		/// <summary>
		/// Maximale Lohnsumme für Geringfügigkeit
		/// </summary>
		public const string EINSTELLUNG_MAXIMALLOHN_GERINGF_BESCH = "MaximallohnGeringfBesch";

		/// <summary>
		/// Mindestlohn pro Stunde
		/// </summary>
		public const string EINSTELLUNG_MINDESTLOHN = "Mindestlohn";

		/// <summary>
		/// Tabelle für Überstunden
		/// </summary>
		public const string TABLE_UEBERSTUNDEN = "TimeUeberstunden";

		/// <summary>
		/// Tabelle für Sonderkonto Überstunden
		/// </summary>
		public const string TABLE_UEBERSTUNDEN_SONDERKONTO = "TimeUeberstundenSonderkonto";

		/// <summary>
		/// Letzte Nachtprüfung
		/// </summary>
		public const string EINSTELLUNG_LETZTE_NAECHTLICHE_PRUEFUNG = "LetzteNachtpruefung";

		/// <summary>
		/// Letzte Tagprüfung
		/// </summary>
		public const string EINSTELLUNG_LETZTE_TAEGLICHE_PRUEFUNG = "LetzteTagpruefung";

		/// <summary>
		/// Kernarbeitszeit 1 Anfang
		/// </summary>
		public const string EINSTELLUNG_KERNARBEITSZEIT_1_START = "Kernarbeitszeit1Start";

		/// <summary>
		/// Kernarbeitszeit 1 Ende
		/// </summary>
		public const string EINSTELLUNG_KERNARBEITSZEIT_1_ENDE = "Kernarbeitszeit1Ende";

		/// <summary>
		/// Kernarbeitszeit 2 Anfang
		/// </summary>
		public const string EINSTELLUNG_KERNARBEITSZEIT_2_START = "Kernarbeitszeit2Start";

		/// <summary>
		/// Kernarbeitszeit 2 Ende
		/// </summary>
		public const string EINSTELLUNG_KERNARBEITSZEIT_2_ENDE = "Kernarbeitszeit2Ende";

		/// <summary>
		/// Berechnungsverfahren Automatischer Pausenabzug für Bestandsmitarbeiter
		/// </summary>
		public const string EINSTELLUNG_BERECHNUNGSVERF_AUTOM_PAUSENABZUG = "BerechnungsverfAutomPausenabzug";

		/// <summary>
		/// Zuschlag aktiv
		/// </summary>
		public const string EINSTELLUNG_ZUSCHLAG_AKTIV = "ZuschlagAktiv";

		/// <summary>
		/// Zuschlag auto Umwandlung
		/// </summary>
		public const string EINSTELLUNG_ZUSCHLAG_AUTO_UMWANDLUNG = "ZuschlagAutoUmwandlung";

		/// <summary>
		/// Nettozeit aktiv
		/// </summary>
		public const string EINSTELLUNG_NETTOZEIT_AKTIV = "NettozeitAktiv";
		
		/// <summary>
		/// Mitarbeiter kann keine Zeit/Abwesenheit eigenständig buchen
		/// </summary>
		public const string EINSTELLUNG_KEINE_ZEIT_BUCHUNGEN = "KeineZeitBuchungen";
		
		/// <summary>
		/// Überprüfung der Kernarbeitszeit E-Mail senden
		/// </summary>
		public const string EINSTELLUNG_KERNARBEITSZEIT_MAIL_SENDEN = "KernArbeitsZeitMailSenden";
		
		
		/// <summary>
		/// Key names for the per-weekday net working time window, one "Von" (from) and one "Bis"
		/// (to) key per day, with the day given by its German two-letter abbreviation after an
		/// underscore. Every day from MO through SO has both keys, so code that loops over the days
		/// can build or look up the pair for any weekday the same way. If a day is added, renamed
		/// or removed here, any such pairing must change with it. Otherwise the lookup for that day
		/// finds no stored value.
		/// </summary>
		public const string EINSTELLUNG_NETTOZEIT_VON_MO = "NettozeitVon_MO";
		/// <summary>
		/// Closing bound of the Monday net time window, paired with NettozeitVon_MO above. Each
		/// "Bis" constant is declared right after its matching "Von" constant.
		/// </summary>
		public const string EINSTELLUNG_NETTOZEIT_BIS_MO = "NettozeitBis_MO";
		public const string EINSTELLUNG_NETTOZEIT_VON_DI = "NettozeitVon_DI";
		public const string EINSTELLUNG_NETTOZEIT_BIS_DI = "NettozeitBis_DI";
		public const string EINSTELLUNG_NETTOZEIT_VON_MI = "NettozeitVon_MI";
		public const string EINSTELLUNG_NETTOZEIT_BIS_MI = "NettozeitBis_MI";
		public const string EINSTELLUNG_NETTOZEIT_VON_DO = "NettozeitVon_DO";
		public const string EINSTELLUNG_NETTOZEIT_BIS_DO = "NettozeitBis_DO";
		public const string EINSTELLUNG_NETTOZEIT_VON_FR = "NettozeitVon_FR";
		public const string EINSTELLUNG_NETTOZEIT_BIS_FR = "NettozeitBis_FR";
		public const string EINSTELLUNG_NETTOZEIT_VON_SA = "NettozeitVon_SA";
		public const string EINSTELLUNG_NETTOZEIT_BIS_SA = "NettozeitBis_SA";
		/// <summary>
		/// Sunday is the last pair and uses the abbreviation SO. A change to the weekday naming
		/// scheme has to keep these stored strings as they are, or values already written under the
		/// old keys are no longer found.
		/// </summary>
		public const string EINSTELLUNG_NETTOZEIT_VON_SO = "NettozeitVon_SO";
		public const string EINSTELLUNG_NETTOZEIT_BIS_SO = "NettozeitBis_SO";

		/// <summary>
		/// Stored as "NettozeitAktiviert", which is a separate key from EINSTELLUNG_NETTOZEIT_AKTIV
		/// ("NettozeitAktiv"). The two names differ only in their last letters. Mixing them up
		/// reads or writes a different setting without raising any error.
		/// </summary>
		public const string EINSTELLUNG_NETTOZEIT_IST_GLOBAL_AKTIVIERT = "NettozeitAktiviert";

		/// <summary>
		/// Anfangszeittext
		/// </summary>
		public const string EINSTELLUNG_ANFANGSZEITTEXT = "AnfangsZeitText";

		/// <summary>
		/// Endzeittext
		/// </summary>
		public const string EINSTELLUNG_ENDEZEITTEXT = "EndeZeitText";

		/// <summary>
		/// Maximale Arbeitszeit
		/// </summary>
		public const string EINSTELLUNG_MAX_ARBEITS_ZEIT = "MaxArbeitsZeit";
		
		/// <summary>
		/// SQL-Zeitabgleich des Servers mit Datenbank-Servern 
		/// </summary>
		public const string EINSTELLUNG_SQL_TIME_SYNCHRONIZATION = "SQLTimeSynchronization";

		/// <summary>
		/// Synchronisierung der SQL-Zeit des berechnenden Servers mit Zeitserver
		/// </summary>
		public const string EINSTELLUNG_WORK_TIME_CALCULATION_SYNCHRONIZATION = "TimesCalcSynchronization";

		/// <summary>
		/// MA Einstellungen
		/// </summary>
		public const string EINSTELLUNG_PAUSEN_PARENT_STATUS = "PauseSettingsParent";

		/// <summary>
		/// Zuschlag aktiv von Mitarbeiter
		/// </summary>
		public const string EINSTELLUNG_ZUSCHLAG_AKTIV_MITARBEITER = "ZuschlagAktivMA";

		/// <summary>
		/// Zuschlag mit Rüstzeit
		/// </summary>
		public const string EINSTELLUNG_ZUSCHLAG_MIT_RUESTZEIT = "ZuschlagMitRuestzeit";

		/// <summary>
		/// Zuschlag mit Vormonatssaldo
		/// </summary>
		public const string EINSTELLUNG_ZUSCHLAG_MIT_VORMONATSSALDO = "ZuschlagMitVormonatssaldo";
	}
}
