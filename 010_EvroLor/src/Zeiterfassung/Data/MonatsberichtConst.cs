/*
 * Gives each monthly-report figure or caption a fixed number. Values 0–51 run without gaps, and a
 * second block from 101 to 121 has values of its own. TAGE and ANZAHL_FEIERTAGE reuse 0 and 1, so
 * they are the same values as Tage and AnzahlFeiertage.
 */
using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Data
{
    public enum MonatsberichtConst
    {
        /// <summary>
        /// Tage = 0 is the enum's default, so an unset field reads as Tage.
        /// </summary>
        Tage = 0,
        AnzahlFeiertage = 1,
        AnzahlAbwesenheitTage = 2,
        UeberstundenUebertrag = 3,
        UeberstundenVerfall = 4,
        UeberstundenMax = 5,
        SollArbeitszeit = 6,
        Arbeitszeit = 7,
        DiffArbeitszeit = 8,
        Pausenzeit = 9,
        MinusDiffAnrechnen = 10,
        UeberstundenkontoMax = 11,
        UeberstundenAusbezahlt = 12,
        UeberstundenGenommen = 13,
        UberstundenGutSchrift = 14,
        AutomPausenabzuege = 15,
        LblBerichtDatumsformat = 16,
        LblBerichtTitleSelektionAnAbw = 17,
        LblBerichtTitleKleinstarbeitnehmer = 18,
        LblBerichtFooterEvrolorZeiterfassung = 19,
        LblBerichtFooterSeitenzahl = 20,
        LblBerichtFooterSeitenzahl1 = 21,
        LblBerichtFooterSeitenzahl2 = 22,
        LblBerichtFooterHinweiseMOB = 23,
        LblBerichtVonDP = 24,
        LblBerichtBisDP = 25,
        LblBerichtErstellerDP = 26,
        LblBerichtDruckdatumDP = 27,
        LblBerichtSpalteMonat = 28,
        LblBerichtSumme = 29,
        LblBerichtAbteilung = 30,
        LblBerichtPersonalnummer = 31,
        LblBerichtMitarbeitername = 32,
        LblBerichtKW = 33,
        LblBerichtKleinstarbeitnehmerAbgeschlossen = 34,
        LblBerichtSummeZeitstunden = 35,
        LblBerichtSummeIndustriestunden = 36,
        LblBerichtFeiertage = 37,
        LblBerichtAutomPausenabzuege = 38,
        LblBerichtUnterschrift = 39,
        LblBerichtDatum = 40,
        LblBerichtVon = 41,
        LblBerichtBis = 42,
        LblBerichtDauer = 43,
        LblBerichtSoll = 44,
        LblBerichtIst = 45,
        LblBerichtSaldo = 46,
        LblBerichtZeittyp = 47,
        LblBerichtHinweis = 48,
        LblBerichtKleinstarbeitnehmerAktWoche = 49,
        LblBerichtAutomPausenabzug = 50,
        /// <summary>
        /// ZuschlagWerte = 51 ends the gap-free block; the next free value in this range is 52.
        /// </summary>
        ZuschlagWerte = 51,
        // Names the callers use; one named here after an existing member is another name for its value.
        TAGE = Tage,
        /// <summary>
        /// Because TAGE equals Tage, both cannot be case labels in one switch, and ToString() on 0
        /// may return either name.
        /// </summary>
        ANZAHL_FEIERTAGE = AnzahlFeiertage,
        // Further names the callers use, each with a value of its own.
        SOLLTAGESARBEITSZEIT = 101,
        /// <summary>
        /// Starting at 101 leaves 52–100 unused, so additions to the first block stay clear of
        /// these values.
        /// </summary>
        TAGESARBEITSZEIT = 102,
        DIFFTAGESARBEITSZEIT = 103,
        ANZAHL_AUTOM_PAUSEN = 104,
        HEADER = 105,
        HEADER_TABLE_FIRST_CELL = 106,
        FOOTER = 107,
        FOOTER_BIS = 108,
        FOOTER_SUMMENZEILE = 109,
        TITLE_VON = 110,
        TITLE_BIS = 111,
        TITLE_DRUCKDATUM = 112,
        TITLE_ERSTELLER = 113,
        BerechneteGearbeiteteZeit = 114,
        EinstellungMaxUeberstundenStunden = 115,
        EinstellungMonatKappungStunden = 116,
        EinstellungMonatVerfallStunden = 117,
        MonatAbschliessbar = 118,
        MonatssaldoTimespan = 119,
        StandardkontoVorjahr = 120,
        /// <summary>
        /// Every member has an explicit value, so inserting a member anywhere leaves all other
        /// numbers unchanged.
        /// </summary>
        ZuschlagSummen = 121,


    }
}
