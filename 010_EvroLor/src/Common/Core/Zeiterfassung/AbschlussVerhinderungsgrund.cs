/*
 * Lists the reasons that can keep a closing from going ahead, each with a fixed number. Keiner = 0
 * is the enum's default, so a field that was never set reads as "no reason". Values 0–10 carry a
 * Description holding a text key, while the alias names and the values from 101 on carry none.
 */
using System.ComponentModel;

namespace Evrolor.Common.Core.Zeiterfassung
{

    public enum AbschlussVerhinderungsgrund
    {
        [Description("AbschlussVerhinderungsgrund.Keiner")]
        Keiner = 0,
        [Description("AbschlussVerhinderungsgrund.KritischerFehler")]
        KritischerFehler = 1,
        [Description("AbschlussVerhinderungsgrund.ZeiterfassungNichtAktiv")]
        ZeiterfassungNichtAktiv = 2,
        /// <summary>
        /// The Description key reads BenutzerNichtBerechtigt, not the member name, so text lookups
        /// must go by the attribute, not by ToString().
        /// </summary>
        [Description("AbschlussVerhinderungsgrund.BenutzerNichtBerechtigt")]
        AktuellerBenutzerNichtBerechtigt = 3,
        [Description("AbschlussVerhinderungsgrund.MonatBereitsAbgeschlossen")]
        MonatBereitsAbgeschlossen = 4,
        [Description("AbschlussVerhinderungsgrund.EinFolgemonatAbgeschlossen")]
        EinFolgemonatAbgeschlossen = 5,
        [Description("AbschlussVerhinderungsgrund.AbzuschliessenderMonatLiegtVorAktivierungDerZeiterfassung")]
        AbzuschliessenderMonatLiegtVorAktivierungDerZeiterfassung = 6,
        [Description("AbschlussVerhinderungsgrund.VormonatNichtAbgeschlossen")]
        VormonatNichtAbgeschlossen = 7,
        [Description("AbschlussVerhinderungsgrund.ZeitpunktDerAktivierungFalsch")]
        ZeitpunktDerAktivierungFalsch = 8,
        [Description("AbschlussVerhinderungsgrund.KeinMonatDesEintrittsDesMitarbeiters")]
        KeinMonatDesEintrittsDesMitarbeiters = 9,
        [Description("AbschlussVerhinderungsgrund.NichtGenehmigtenEintraegen")]
        NichtGenehmigtenEintraegen = 10,
        // Names the callers use; one named here after an existing member is another name for its value.
        KritischeFehler = KritischerFehler,
        /// <summary>
        /// Aliases share a value with an earlier member, so one switch cannot list both as case
        /// labels, and ToString() on such a value may return any of its names.
        /// </summary>
        KRITISCHER_FEHLER = KritischerFehler,
        KeineBerechtigung = AktuellerBenutzerNichtBerechtigt,
        MonatIstAbgeschlossen = MonatBereitsAbgeschlossen,
        Monat_bereits_abgeschlossen = MonatBereitsAbgeschlossen,
        Vormonat_nicht_abgeschlossen = VormonatNichtAbgeschlossen,
        Vormonat_offen = VormonatNichtAbgeschlossen,
        Monat_vor_Zeiterfassungseintritt = AbzuschliessenderMonatLiegtVorAktivierungDerZeiterfassung,
        ZeiterfassungWurdeSpaeterAktiviert = ZeitpunktDerAktivierungFalsch,
        // Further names the callers use, each with a value of its own.
        ErsteNichtAbgeschlossenenMonat = 101,
        /// <summary>
        /// This block starts at 101, well away from 0–10, so these values never equal the aliased
        /// members above.
        /// </summary>
        Mitarbeiter_im_Urlaub = 102,
        MehrEreignisseAm1_Tag = 103,
        FalscheAnzahlProjekt = 104,
        SonderkontoMax_ueberschritten = 105,
        SonderkontoMin_ueberschritten = 106,
    }
}
