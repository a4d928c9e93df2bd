/*
 * Holds the string constants that the report code shares: Stimulsoft template file names (.mrt),
 * folder names, names for temporary PDF files, and keys for report metadata and data columns. The
 * keys are grouped by prefix, such as METADATEN_, MOB_SPALTE_ or one prefix per report like
 * STAMMDATEN_ or RESTURLAUB_. There is no state, no method and no call order, and every member is
 * a compile-time string. Several groups reuse the same strings, such as "Personalnummer",
 * "Mitarbeiter", "Abteilung" or "Abzug", yet each constant stands alone, so editing one value
 * leaves the others unchanged.
 */
using Stimulsoft.Report;
using System;

namespace Evrolor.Common.Core.Zeiterfassung.Berichte
{
  /// <summary>
  /// Only const fields live here, and C# makes them implicitly static, so they are read as
  /// BerichtConst.NAME without an instance. Their values are copied into each calling assembly at
  /// compile time, so a changed value reaches other assemblies only once they are rebuilt.
  /// </summary>
  public class BerichtConst
  {
    /// <summary>
    /// Bare folder names without separators or root; SUITE_EVROLOR_SOLUTION contains a space, which
    /// is part of the name and has to stay intact when it is joined into a path.
    /// </summary>
    public const string ZEREPORTS_SUBDIR = "ZEReports";
    public const string SUITE_REPORT_SUBDIR = "Berichte";
    public const string SUITE_EVROLOR_SOLUTION = "EvroLor Solutions";

    /// <summary>
    /// File names of report templates in Stimulsoft's .mrt format, without folder. Where a file
    /// system compares names by case, they have to match the files exactly, including the
    /// lower-case "report" prefix that three of them carry.
    /// </summary>
    public const string STANDARD_MONATSBERICHT_FILENAME = "StandardMonatsbericht.mrt";
    public const string STANDARD_ABTEILUNGSBERICHT_FILENAME = "StandardAbteilungsbericht.mrt";
    public const string JAHRESVERLAUF_MITARBEITER_BERICHT_FILENAME = "JahresverlaufKontostaende.mrt";
    public const string JAHRESVERLAUF_ABTEILUNGEN_BERICHT_FILENAME = "JahresverlaufAbteilungenKontostaende.mrt";
    public const string ZAHLUNGSUEBERSICHT_BERICHT_FILENAME = "Zahlungsuebersicht.mrt";
    public const string MONATLICH_ANWESENHEIT_ABWESEHEIT_BERICHT_FILENAME = "MonatlichAnwesenheitAbwesenheit.mrt";
    public const string WOCHENTLICH_KLEINSTARBEITNEHMER_FILENAME = "WochentlichKleinstarbeitnehmer.mrt";
    public const string BERICHT_KAPAZITAETSPLANUNG_FILENAME = "Kapazitaetsplanung.mrt";
    public const string BERICHT_ANTRAGSFORMULAR_FILENAME = "reportAntragsformular.mrt";
    public const string BERICHT_KRANKHEITSTAGE_FILENAME = "Krankheitstage.mrt";
    public const string BERICHT_GEBURTSTAG_FILENAME = "Geburtstagsliste.mrt";
    public const string BERICHT_JUBILAEUM_FILENAME = "Jubilaeumsliste.mrt";
    public const string BERICHT_JUBILAEUM_MITGEBURTSTAG_FILENAME = "JubilaeumslisteMitGeburtstag.mrt";
    public const string BERICHT_STAMMDATEN_FILENAME = "Stammdaten.mrt";
    public const string BERICHT_STAMMDATEN_FOR_USERS_FILENAME = "StammdatenForUsers.mrt";
    public const string BERICHT_STAMMDATEN_COMPLETE_FOR_USERS_FILENAME = "StammdatenCompleteForUsers.mrt";
    public const string BERICHT_MITARBEITERLISTE_FILENAME = "reportMitarbeiterliste.mrt";
    public const string BERICHT_RESTURLAUB_FILENAME = "reportResturlaub.mrt";
    public const string BERICHT_URLAUBSUEBERSICHT_FILENAME = "Urlaubsuebersicht.mrt";
    public const string BERICHT_UBERSTUNDEN_FILENAME = "UberstundenUM.mrt";
    public const string BERICHT_URLAUBSUEBERSICHT_MITDREISPALTEN_FILENAME = "UrlaubsuebersichtMitDreiSpalten.mrt";
    public const string BERICHT_SELEKTIONEINTRAGE_FILENAME = "SelektionEintraege.mrt";
    public const string BERICHT_SELEKTIONEINTRAGEPERSONAL_FILENAME = "SelektionEintraegePersonalNummer.mrt";
    public const string BERICHT_SELEKTIONEINTRAGEINFO_FILENAME = "SelektionEintraegeMitInfo.mrt";
    public const string BERICHT_SELEKTIONEINTRAGEPERSONALANDINFO_FILENAME = "SelektionEintraegeMitPernummUndInfo.mrt";
    public const string BERICHT_QUALIFIKATION_FILENAME = "Qualifikation.mrt";
    public const string BERICHT_QUALIFIKATION_ZWEI_WOCHEN_FILENAME = "QualifikationZweiWochen.mrt";
    public const string BERICHT_JAHRES_KALENDAR_FILENAME = "JahresKalendar.mrt";
    public const string BERICHT_DETAIL_BERICHT_FILENAME = "DetailBericht.mrt";
    /// <summary>
    /// The last three template names drop the _FILENAME suffix used above but hold .mrt file names
    /// all the same.
    /// </summary>
    public const string BERICHT_EIGENSCHAFTEN_VON_URLAUB = "EigenschaftenVonUrlaub.mrt";
    public const string BERICHT_RESTURLAUB_ZUM_VERFALLSDATUM = "ResturlaubZumVerfallsdatum.mrt";
    public const string BERICHT_BETRIEBS_URLAUB_PLANUNG = "BetriebsurlaubPlanung.mrt";

    /// <summary>
    /// Fixed output names with no folder and no unique part, so each new PDF of one kind written
    /// into the same folder gets the same name as the last one.
    /// TMP_WOCHENTLICH_KLEINSTARBEITNEHMER_PDF_NAME has no Tmp prefix and shares its base name with
    /// WOCHENTLICH_KLEINSTARBEITNEHMER_FILENAME, differing only in extension.
    /// </summary>
    public const string TMP_PDF_NAME = "TmpMonatsbericht.pdf";
    public const string TMP_ZAHLUNGSUEBERSICHT_PDF_NAME = "TmpZahlungsuebersicht.pdf";
    public const string TMP_MONATLICH_ABW_ANW_PDF_NAME = "TmpMonatlichAbwAnw.pdf";
    public const string TMP_WOCHENTLICH_KLEINSTARBEITNEHMER_PDF_NAME = "WochentlichKleinstarbeitnehmer.pdf";
    public const string TMP_MONATS_KALENDAR_PDF_NAME = "TmpMonatsKalendar.pdf";

    /// <summary>
    /// General header keys whose values mix Pascal case ("DocumentTitle", "BerichtVon") with lower
    /// camel case ("kw", "mitarbeiterId", "ersterTag"), so use the constant instead of retyping the
    /// literal to keep case and spelling exact.
    /// </summary>
    public const string METADATEN_DOCUMENT_TITLE = "DocumentTitle";
    public const string METADATEN_VON = "BerichtVon";
    public const string METADATEN_BIS = "BerichtBis";
    public const string METADATEN_DRUCKDATUM = "Druckdatum";
    public const string METADATEN_ERSTELLER = "Ersteller";
    public const string METADATEN_MITARBEITER = "Mitarbeiter";
    public const string METADATEN_PRODUKT = "Produkt";
    public const string METADATEN_FIRMA = "Firma";
    public const string METADATEN_VERSION = "Version";
    public const string METADATEN_SUMME = "Summe";
    public const string METADATEN_KW = "kw";
    public const string METADATEN_JAHR = "jahr";
    public const string METADATEN_MAID = "mitarbeiterId";
    public const string METADATEN_NAME = "name";
    public const string METADATEN_ERSTERTAG = "ersterTag";
    public const string METADATEN_SUB_TITLE = "SubTitle";

    /// <summary>
    /// Two single vacation values, separate from the totals group below, whose keys spell the same
    /// ideas differently ("UrlaubssummeVorjahr", "UrlaubssummeJahr").
    /// </summary>
    public const string METADATEN_URLAUBVJ = "UrlaubVJ";
    public const string METADATEN_URLAUBJ = "UrlaubJ";

    /// <summary>
    /// Totals group of eleven keys. The value often reads differently from the constant name:
    /// METADATEN_SUMMESONDERU is "SUsumme" and METADATEN_SUMMEAUSGEZAHLTVV is "AusgezahltVorjahr",
    /// so search for the value when tracing where a string is consumed.
    /// </summary>
    public const string METADATEN_SUMMEURLAUBVJ = "UrlaubssummeVorjahr";
    public const string METADATEN_SUMMEURLAUBAJ = "UrlaubssummeJahr";
    public const string METADATEN_SUMMESONDERU = "SUsumme";
    public const string METADATEN_SUMMEAUSGEZAHLTVV = "AusgezahltVorjahr";
    public const string METADATEN_SUMMEAUSGEZAHLTNV = "AusgezahltJahr";
    public const string METADATEN_SUMMEANSPRUCH = "GesamturlaubAnspruch";
    public const string METADATEN_SUMMEKRANK = "GesamtKrank";
    public const string METADATEN_SUMMEGENOMMEN = "GesamturlaubGenommen";
    public const string METADATEN_SUMMEBEANTRAGT = "GesamturlaubBeantragt";
    public const string METADATEN_SUMMEVERFALLEN = "GesamtVerfallen";
    public const string METADATEN_SUMMERESTURLAUB = "GesamtResturlaub";

    /// <summary>
    /// Averages, one for each of the eleven totals above and in the same order; two values contain
    /// a space, "Mittelwerturlaubaktuelles Jahr" and "MittelwertAusgezahltaktuelles Jahr", and the
    /// space belongs to the key.
    /// </summary>
    public const string METADATEN_MITTEL_SUMMEURLAUBVJ = "MittelwerturlaubVorjahr";
    public const string METADATEN_MITTEL_SUMMEURLAUBAJ = "Mittelwerturlaubaktuelles Jahr";
    public const string METADATEN_MITTEL_SUMMESONDERU = "MittelwertSonderurlaub";
    public const string METADATEN_MITTEL_SUMMEAUSGEZAHLTVV = "MittelwertAusgezahltVorjahr";
    public const string METADATEN_MITTEL_SUMMEAUSGEZAHLTNV = "MittelwertAusgezahltaktuelles Jahr";
    public const string METADATEN_MITTEL_SUMMEANSPRUCH = "MittelwertAnspruch";
    public const string METADATEN_MITTEL_SUMMEKRANK = "MittelwertKrank";
    public const string METADATEN_MITTEL_SUMMEGENOMMEN = "MittelwertGenommen";
    public const string METADATEN_MITTEL_SUMMEBEANTRAGT = "MittelwertBeantragt";
    public const string METADATEN_MITTEL_SUMMEVERFALLEN = "MittelwertVerfallen";
    public const string METADATEN_MITTEL_SUMMERESTURLAUB = "Mittelwerturlaub";

    /// <summary>
    /// Percentages, again one per total in the same order, with two space-containing values ending
    /// in "aktuelles Jahr".
    /// </summary>
    public const string METADATEN_PROZENT_SUMMEURLAUBVJ = "ProzentUrlaubVorjahr";
    public const string METADATEN_PROZENT_SUMMEURLAUBAJ = "ProzentUrlaubaktuelles Jahr";
    public const string METADATEN_PROZENT_SUMMESONDERU = "ProzentSonderurlaub";
    public const string METADATEN_PROZENT_SUMMEAUSGEZAHLTVV = "ProzentUrlaubAusgezahltVorjahr";
    public const string METADATEN_PROZENT_SUMMEAUSGEZAHLTNV = "ProzentUrlaubAusgezahltaktuelles Jahr";
    public const string METADATEN_PROZENT_SUMMEANSPRUCH = "ProzentUrlaubAnspruch";
    public const string METADATEN_PROZENT_SUMMEKRANK = "ProzentKrank";
    public const string METADATEN_PROZENT_SUMMEGENOMMEN = "ProzentUrlaubGenommen";
    public const string METADATEN_PROZENT_SUMMEBEANTRAGT = "ProzentUrlaubBeantragt";
    public const string METADATEN_PROZENT_SUMMEVERFALLEN = "ProzentUrlaubVerfallen";
    public const string METADATEN_PROZENT_SUMMERESTURLAUB = "ProzentUrlaubResturlaub";
    /// <summary>
    /// The only legend key defined here; its value ends in 1, but no second legend line is declared
    /// in this class.
    /// </summary>
    public const string METADATEN_PROZENT_LEGEND_1 = "LegendLine1";

    /// <summary>
    /// Per-employee header keys, all in lower camel case like "istArbeitszeit" and
    /// "abgeschlossenAm", unlike most other groups in this class.
    /// </summary>
    public const string METADATEN_PERSONALNUMMER = "personalnummer";
    public const string METADATEN_ABTEILUNG = "abteilung";
    public const string METADATEN_ISTAZ = "istArbeitszeit";
    public const string METADATEN_SOLLAZ = "sollArbeitszeit";
    public const string METADATEN_DIFFAZ = "diffArbeitszeit";
    public const string METADATEN_FEIERTAGE = "feiertage";
    public const string METADATEN_AUTOM_PAUSENABZUEGE = "automPausenabzuege";
    public const string METADATEN_IST_ABGESCHLOSSEN = "abgeschlossen";
    public const string METADATEN_ABGESCHLOSSEN_AM = "abgeschlossenAm";

    /// <summary>
    /// Column names under the MOB_SPALTE_ prefix, all in lower camel case. Detail columns pair with
    /// their base column ("anwesenheit" with "anwesenheitDetail", "abwesenheit" with
    /// "abwesenheitDetail"), and the day columns tagessumme, tagessoll and tagesdiff are followed
    /// by kumtagesdiff and kumtagessaldo.
    /// </summary>
    public const string MOB_SPALTE_TAG = "tag";
    public const string MOB_SPALTE_TAGESSUMME = "tagessumme";
    public const string MOB_SPALTE_TAGESSOLL = "tagessoll";
    public const string MOB_SPALTE_TAGESDIFF = "tagesdiff";
    public const string MOB_SPALTE_KUMTAGESDIFF = "kumtagesdiff";
    public const string MOB_SPALTE_KUMTAGESSALDO = "kumtagessaldo";
    public const string MOB_SPALTE_KEINE_AZ = "keineArbeitszeitGeplant";
    public const string MOB_SPALTE_FEIERTAG = "feiertag";
    public const string MOB_SPALTE_ANWESENHEIT = "anwesenheit";
    public const string MOB_SPALTE_ANW_DETAIL = "anwesenheitDetail";
    public const string MOB_SPALTE_ABWESENHEIT = "abwesenheit";
    public const string MOB_SPALTE_ABW_DETAIL = "abwesenheitDetail";
    /// <summary>
    /// These column names ("von", "bis") are different strings from the header keys METADATEN_VON
    /// and METADATEN_BIS ("BerichtVon", "BerichtBis").
    /// </summary>
    public const string MOB_SPALTE_VON = "von";
    public const string MOB_SPALTE_BIS = "bis";
    public const string MOB_SPALTE_DAUER = "dauer";
    public const string MOB_SPALTE_ZEITTYP = "zeittyp";
    public const string MOB_SPALTE_ZEITTYP_TEXT = "zeittypText";
    public const string MOB_SPALTE_ZEITTYP_GESAMT = "zeittypTextGesamt";
    public const string MOB_SPALTE_KOMMENTAR = "kommentar";
    public const string MOB_SPALTE_KORREKTUR = "korrektur";
    public const string MOB_SPALTE_KOMMENTAR_KORREKTUR = "kommentarKorrektur";
    public const string MOB_SPALTE_AUTOM_PAUSENABZUG_DAUER = "automPausenabzugDauer";
    public const string MOB_SPALTE_HINWEIS = "hinweis";

    /// <summary>
    /// Capacity planning column names in Pascal case; "Name" and "Personalnummer" are the same
    /// strings used by the KRANKHEITSTAGE_, STAMMDATEN_ and other groups.
    /// </summary>
    public const string KAPAZITAETSPLANUNG_NAME = "Name";
    public const string KAPAZITAETSPLANUNG_PERSONALNUMMER = "Personalnummer";
    public const string KAPAZITAETSPLANUNG_IST_ABTEILUNG = "IstAbteilung";
    public const string KAPAZITAETSPLANUNG_KAPAZITAET = "Kapazitaet";
    public const string KAPAZITAETSPLANUNG_RESTKAPAZITAET = "RestKapazitaet";
    public const string KAPAZITAETSPLANUNG_ABW_SUMME = "AbwSumme";

    /// <summary>
    /// KRANKHEITSTAGE_MITARBEITER holds "Name", not "Mitarbeiter" as GEBURTSTAG_MITARBEITER and
    /// JUBILAEUM_MITARBEITER do, so the constant name does not predict the column string.
    /// </summary>
    public const string KRANKHEITSTAGE_MITARBEITER = "Name";
    public const string KRANKHEITSTAGE_PERSONALNUMMER = "Personalnummer";
    public const string KRANKHEITSTAGE_KRANKTAGE = "Kranktage";

    public const string GEBURTSTAG_MITARBEITER = "Mitarbeiter";
    public const string GEBURTSTAG_ABTEILUNG = "Abteilung";
    public const string GEBURTSTAG_GEBURTSTAG = "Geburtstag";
    public const string GEBURTSTAG_STERNZEICHEN = "Sternzeichen";
    public const string GEBURTSTAG_WOCHENTAG = "Wochentag";
    public const string GEBURTSTAG_ALTER = "Alter";

    /// <summary>
    /// JUBILAEUM_DATUM and JUBILAEUM_DATUM_STRING name two separate columns. JUBILAEUM_GeburtsTag
    /// holds "GeburtsDatum", a different string from the "Geburtstag" used by the birthday and
    /// master data groups.
    /// </summary>
    public const string JUBILAEUM_MITARBEITER = "Mitarbeiter";
    public const string JUBILAEUM_EINTRITTSDATUM = "Eintrittsdatum";
    public const string JUBILAEUM_JUBILAEUM = "Jubilaeum";
    public const string JUBILAEUM_DATUM = "Datum";
    public const string JUBILAEUM_DATUM_STRING = "DatumString";
    public const string JUBILAEUM_GeburtsTag = "GeburtsDatum";
    public const string JUBILAEUM_JahreAlt = "JahreAlt";
    public const string JUBILAEUM_TYP = "JubilaeumTyp";

    /// <summary>
    /// Master data, the largest group here at 33 keys, all in Pascal case with no spaces.
    /// </summary>
    public const string STAMMDATEN_NAME = "Name";
    public const string STAMMDATEN_ABTEILUNG = "Abteilung";
    public const string STAMMDATEN_REGION = "Region";
    public const string STAMMDATEN_PASSWORT = "Passwort";
    public const string STAMMDATEN_GEBURTSTAG = "Geburtstag";
    public const string STAMMDATEN_EMAIL = "EMail";
    public const string STAMMDATEN_POSITION = "Position";
    public const string STAMMDATEN_PERSONALNUMMER = "Personalnummer";
    public const string STAMMDATEN_RUFNUMMER = "Rufnummer";
    public const string STAMMDATEN_KINDER = "Kinder";
    public const string STAMMDATEN_FAMILIENSTAND = "Familienstand";
    public const string STAMMDATEN_VOLLZEITMITARBEITER = "Vollzeitmitarbeiter";
    public const string STAMMDATEN_EXTERNERMITARBEITER = "ExternerMitarbeiter";
    public const string STAMMDATEN_EINTRITTSDATUM = "Eintrittsdatum";
    public const string STAMMDATEN_AUSTRITTSDATUM = "Austrittsdatum";
    public const string STAMMDATEN_VERFALLSDATUM = "AbweichendesVerfallsdatum";
    public const string STAMMDATEN_STELLVERTRETER = "Stellvertreter";
    public const string STAMMDATEN_JAHRESURLAUB = "Jahresurlaub";
    public const string STAMMDATEN_ARBEITSZEITART = "Arbeitszeitart";
    /// <summary>
    /// One key per weekday from Monday to Sunday, seven in all, each being "Arbeitstag" followed by
    /// the German day name.
    /// </summary>
    public const string STAMMDATEN_MONTAG = "ArbeitstagMontag";
    public const string STAMMDATEN_DIENSTAG = "ArbeitstagDienstag";
    public const string STAMMDATEN_MITTWOCH = "ArbeitstagMittwoch";
    public const string STAMMDATEN_DONNERSTAG = "ArbeitstagDonnerstag";
    public const string STAMMDATEN_FREITAG = "ArbeitstagFreitag";
    public const string STAMMDATEN_SAMSTAG = "ArbeitstagSamstag";
    public const string STAMMDATEN_SONNTAG = "ArbeitstagSonntag";
    public const string STAMMDATEN_WOCHEN_ARBEITS_STUNDEN = "Wochenarbeitsstunden";
    public const string STAMMDATEN_LOGIN_NAME = "Loginname";
    public const string STAMMDATEN_ACTIVE_DIRECTORY = "ActiveDirectory";
    public const string STAMMDATEN_DEFAULT_STELLVERTRETER = "DefaultStellvertreter";
    public const string STAMMDATEN_STELLVERTRETER_GRUPPE = "StellvertreterGruppe";
    public const string STAMMDATEN_STELLVERTRETUNG_ERFORDERLICH = "StellvertretungErforderlich";
    public const string STAMMDATEN_OBLIGATORISCHE_STELLVERTRETER = "ObligatorischeStellvertreter";

    /// <summary>
    /// Employee list headers read like display text: MITARBEITERLISTE_EMAIL is "E-Mail" with a
    /// hyphen, a different string from STAMMDATEN_EMAIL ("EMail").
    /// </summary>
    public const string MITARBEITERLISTE_ABTEILUNG = "Abteilung";
    public const string MITARBEITERLISTE_VORNAME = "Vorname";
    public const string MITARBEITERLISTE_NACHNAME = "Nachname";
    public const string MITARBEITERLISTE_GEBURTSTAG = "Geburtstag";
    public const string MITARBEITERLISTE_GESCHLECHT = "Geschlecht";
    public const string MITARBEITERLISTE_EMAIL = "E-Mail";

    /// <summary>
    /// Remaining-vacation columns. Several values hold spaces, dots or a percent sign ("Ausgezahlt
    /// v.V.", "Ausgezahlt n.V.", "Mittelwert%"), and these characters are part of the key.
    /// </summary>
    public const string RESTURLAUB_PERSONALNUMMER = "Personalnummer";
    public const string RESTURLAUB_MITARBEITER = "Mitarbeiter";
    public const string RESTURLAUB_ABTEILUNG = "Abteilung";
    public const string RESTURLAUB_URLAUBVJ = "UrlaubVorjahr";
    public const string RESTURLAUB_URLAUBAJ = "UralaubJahr";
    public const string RESTURLAUB_SONDERU = "Sonderurlaub";
    public const string RESTURLAUB_AUSGEZAHLTVV = "Ausgezahlt v.V.";
    public const string RESTURLAUB_AUSGEZAHLTNV = "Ausgezahlt n.V.";
    public const string RESTURLAUB_ANSPRUCH = "Anspruch";
    public const string RESTURLAUB_KRANK = "Krank";
    public const string RESTURLAUB_GENOMMEN = "Genommen";
    public const string RESTURLAUB_BEANTRAGT = "Beantragt";
    public const string RESTURLAUB_VERFALLEN = "Verfallen";
    public const string RESTURLAUB_RESTURLAUB = "Resturlaub";
    /// <summary>
    /// Three separate keys; RESTURLAUB_MITTELWERTPROZENT differs from RESTURLAUB_MITTELWERT only by
    /// its trailing percent sign.
    /// </summary>
    public const string RESTURLAUB_GESAMT = "Gesamt";
    public const string RESTURLAUB_MITTELWERT = "Mittelwert";
    public const string RESTURLAUB_MITTELWERTPROZENT = "Mittelwert%";

    /// <summary>
    /// Shares most values with the RESTURLAUB_ group. In place of that group's two year columns it
    /// uses "BeforeStartYear" and "StartYear", and it adds "InfoMessage" and "ShowMessage".
    /// </summary>
    public const string URLAUBSUEBERSICHT_PERSONALNUMMER = "Personalnummer";
    public const string URLAUBSUEBERSICHT_MITARBEITER = "Mitarbeiter";
    public const string URLAUBSUEBERSICHT_INFOMESSAGE = "InfoMessage";
    public const string URLAUBSUEBERSICHT_SHOWMESSAGE = "ShowMessage";
    public const string URLAUBSUEBERSICHT_ABTEILUNG = "Abteilung";
    public const string URLAUBSUEBERSICHT_BEFORESTARTYEAR = "BeforeStartYear";
    public const string URLAUBSUEBERSICHT_STARTYEAR = "StartYear";
    public const string URLAUBSUEBERSICHT_SONDERU = "Sonderurlaub";
    public const string URLAUBSUEBERSICHT_AUSGEZAHLTVV = "Ausgezahlt v.V.";
    public const string URLAUBSUEBERSICHT_AUSGEZAHLTNV = "Ausgezahlt n.V.";
    public const string URLAUBSUEBERSICHT_ANSPRUCH = "Anspruch";
    public const string URLAUBSUEBERSICHT_KRANK = "Krank";
    public const string URLAUBSUEBERSICHT_GENOMMEN = "Genommen";
    public const string URLAUBSUEBERSICHT_BEANTRAGT = "Beantragt";
    public const string URLAUBSUEBERSICHT_VERFALLEN = "Verfallen";
    public const string URLAUBSUEBERSICHT_RESTURLAUB = "Resturlaub";

    /// <summary>
    /// Overtime overview with seven Pascal-case keys; values do not always follow the constant
    /// name, as UBERSTUNDENBERSICHT_UBERTRAF_AUS holds "UbertragAus", so copy the value rather than
    /// deriving it from the name.
    /// </summary>
    public const string UBERSTUNDENBERSICHT_PERSONALNUMMER = "Personalnummer";
    public const string UBERSTUNDENBERSICHT_MITARBEITER = "Mitarbeiter";
    public const string UBERSTUNDENBERSICHT_ABTEILUNG = "Abteilung";
    public const string UBERSTUNDENBERSICHT_UBERTRAF_AUS = "UbertragAus";
    public const string UBERSTUNDENBERSICHT_GELEISTET = "Geleistet";
    public const string UBERSTUNDENBERSICHT_GENOMMEN = "Genommen";
    public const string UBERSTUNDENBERSICHT_VERFUGBAR = "Ferfugbar";

    /// <summary>
    /// Selection entry columns, where "Zeitraum Start" and "Zeitraum End" contain a space.
    /// SELEKTIONEINTRAEGE_AN_ABWESENHEIT ("An_abwesenheit") differs from
    /// DETAILBERICHT_AN_ABWESENHEIT ("An/Abwesenheit"), so the two cannot stand in for each other.
    /// </summary>
    public const string SELEKTIONEINTRAEGE_NR = "Nr";
    public const string SELEKTIONEINTRAEGE_ZEITRAUM_START = "Zeitraum Start";
    public const string SELEKTIONEINTRAEGE_ZEITRAUM_END = "Zeitraum End";
    public const string SELEKTIONEINTRAEGE_AN_ABWESENHEIT = "An_abwesenheit";
    public const string SELEKTIONEINTRAEGE_STATUS = "Status";
    public const string SELEKTIONEINTRAEGE_ARBEITSTAGE = "Arbeitstage";
    public const string SELEKTIONEINTRAEGE_ABZUG = "Abzug";
    public const string SELEKTIONEINTRAEGE_WOCHENTAGE = "Wochentage";
    public const string SELEKTIONEINTRAEGE_ARBEITSTAGE_SUMME = "ArbeitstageSumme";
    public const string SELEKTIONEINTRAEGE_WOCHENTAGE_SUMME = "WochentageSumme";
    public const string SELEKTIONEINTRAEGE_COLUMN_INFO = "Info";

    public const string QUALIFIKATION_LABEL = "Qualifikation";

    /// <summary>
    /// These two values contain the umlaut "ä", so this source file must stay in an encoding that
    /// keeps it, or the strings change.
    /// </summary>
    public const string DETAILBERICHT_GNEHMIGTE_EINTRAGE = "Genehmigte Einträge";
    public const string DETAILBERICHT_BEANTRAGTE_EINTRAGE = "Beantragte Einträge";

    /// <summary>
    /// Detail report keys: first one value key per item, then from DETAILBERICHT_JAHRESURLAUB_LBL
    /// on one label key per item.
    /// </summary>
    public const string DETAILBERICHT_RESTURLAUB_TITLE = "ResturlaubTitle";
    public const string DETAILBERICHT_SUMMEN = "Summen";
    public const string DETAILBERICHT_PERIODE = "Periode";
    /// <summary>
    /// DETAILBERICHT_ARBEITSTAGE holds "Arbeitstage/ Stunden", with a slash followed by a space,
    /// and is a different string from SELEKTIONEINTRAEGE_ARBEITSTAGE ("Arbeitstage").
    /// </summary>
    public const string DETAILBERICHT_ARBEITSTAGE = "Arbeitstage/ Stunden";
    public const string DETAILBERICHT_WOCHENTAGE = "Wochentage";
    public const string DETAILBERICHT_ABZUG = "Abzug";
    public const string DETAILBERICHT_AN_ABWESENHEIT = "An/Abwesenheit";
    public const string DETAILBERICHT_AZAHL = "Anzahl";
    public const string DETAILBERICHT_JAHRESURLAUB = "Jahresurlaub";
    public const string DETAILBERICHT_SONDERURLAUB = "Sonderurlaub";
    public const string DETAILBERICHT_MODIFIKATION = "Modifikation";
    public const string DETAILBERICHT_GENEHMIGT = "Genehmigt";
    public const string DETAILBERICHT_BEANTRAGT = "Beantragt";
    public const string DETAILBERICHT_AUSBEZAHLT_NV = "AusbezahltNV";
    public const string DETAILBERICHT_AUSBEZAHLT_VV = "AusbezahltVV";
    public const string DETAILBERICHT_RESTURLAUB_AUS_VOHRJAHR = "ResturlaubAusVorjahr";
    public const string DETAILBERICHT_VERFALLSDATUM = "Verfallsdatum";
    public const string DETAILBERICHT_RESURLAUB_SUMMEN = "ResturlaubSum";
    public const string DETAILBERICHT_UEBERSTUNDEN = "Useberstunden";
    /// <summary>
    /// Eleven of these twelve label keys are the matching value key above plus "Label"
    /// (Jahresurlaub becomes JahresurlaubLabel, ResturlaubSum becomes ResturlaubSumLabel).
    /// DETAILBERICHT_ANZAHL_LBL is not built from DETAILBERICHT_AZAHL that way, so take label keys
    /// from here instead of appending the suffix.
    /// </summary>
    public const string DETAILBERICHT_JAHRESURLAUB_LBL = "JahresurlaubLabel";
    public const string DETAILBERICHT_SONDERURLAUB_LBL = "SonderurlaubLabel";
    public const string DETAILBERICHT_MODIFIKATION_LBL = "ModifikationLabel";
    public const string DETAILBERICHT_GENEHMIGT_LBL = "GenehmigtLabel";
    public const string DETAILBERICHT_BEANTRAGT_LBL = "BeantragtLabel";
    public const string DETAILBERICHT_AUSBEZAHLT_NV_LBL = "AusbezahltNVLabel";
    public const string DETAILBERICHT_AUSBEZAHLT_VV_LBL = "AusbezahltVVLabel";
    public const string DETAILBERICHT_RESTURLAUB_AUS_VOHRJAHR_LBL = "ResturlaubAusVorjahrLabel";
    public const string DETAILBERICHT_VERFALLSDATUM_LBL = "VerfallsdatumLabel";
    public const string DETAILBERICHT_RESURLAUB_SUMMEN_LBL = "ResturlaubSumLabel";
    public const string DETAILBERICHT_UEBERSTUNDEN_LBL = "UseberstundenLabel";
    public const string DETAILBERICHT_ANZAHL_LBL = "AnahlLabel";

    /// <summary>
    /// RESTURLAUB_ZUM_VERFALLSDATUM is not the same string as DETAILBERICHT_VERFALLSDATUM, while
    /// RESTURLAUB_ZUM_RESTURLAUB_AUS_VOHRJAH matches DETAILBERICHT_RESTURLAUB_AUS_VOHRJAHR
    /// ("ResturlaubAusVorjahr").
    /// </summary>
    public const string RESTURLAUB_ZUM_MITARBEITER = "Mitarbeiter";
    public const string RESTURLAUB_ZUM_PERSONALNUMMER = "Personalnummer";
    public const string RESTURLAUB_ZUM_VERFALLSDATUM = "Verfalsdatum";
    public const string RESTURLAUB_ZUM_RESTURLAUB = "Resturlaub";
    public const string RESTURLAUB_ZUM_RESTURLAUB_AUS_VOHRJAH = "ResturlaubAusVorjahr";

    /// <summary>
    /// BETRIEBSFERIEN_ABZUG holds the same "Abzug" as SELEKTIONEINTRAEGE_ABZUG and
    /// DETAILBERICHT_ABZUG, though each constant can be changed on its own.
    /// </summary>
    public const string BETRIEBSFERIEN_ABZUG = "Abzug";
    public const string BETRIEBSFERIEN_PERIODE_TEXT = "PeriodeText";
  }
}
