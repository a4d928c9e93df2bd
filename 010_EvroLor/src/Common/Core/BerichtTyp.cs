/*
 * Lists report kinds as enum members with explicit numbers, and each member up to
 * ZEZuschlageOnlyAZ carries a Description text that begins with "BerichtTyp.". The list ends with
 * alias names that reuse earlier numbers. Because every value is written out, moving a member does
 * not change any number. default(BerichtTyp) is 0, which no member has.
 */
namespace Evrolor.Common.Core
{
    public enum BerichtTyp
    {
        [System.ComponentModel.Description("BerichtTyp.MonatlichAnwesenheitAbwesenheit")]
        MonatlichAnwesenheitAbwesenheit = 10,
        [System.ComponentModel.Description("BerichtTyp.WochentlichKleinstarbeitnehmer")]
        WochentlichKleinstarbeitnehmer = 11,
        [System.ComponentModel.Description("BerichtTyp.Kapazitaetsplanung")]
        Kapazitaetsplanung = 12,
        [System.ComponentModel.Description("BerichtTyp.Stammdaten")]
        Stammdaten = 13,
        /// <summary>
        /// No member has the value 14. After 28 the numbers jump to 101 and then to 201 through
        /// 205. So Enum.IsDefined is false for 14 or 29, even though casting either int to
        /// BerichtTyp succeeds.
        /// </summary>
        [System.ComponentModel.Description("BerichtTyp.Jubilaeum")]
        Jubilaeum = 15,
        [System.ComponentModel.Description("BerichtTyp.Geburtstag")]
        Geburtstag = 16,
        /// <summary>
        /// The Description text here is BerichtTyp.Antragsformular, not the member name. The same
        /// mismatch holds for BetriebsurlaubPlanung, Eintraege and ZEAbteilingMonats, so mapping to
        /// or from the text has to go through the attribute, not the name.
        /// </summary>
        [System.ComponentModel.Description("BerichtTyp.Antragsformular")]
        BlankoAntragsformular = 17,
        [System.ComponentModel.Description("BerichtTyp.Mitarbeiterliste")]
        Mitarbeiterliste = 18,
        [System.ComponentModel.Description("BerichtTyp.Krankheitstage")]
        Krankheitstage = 19,
        [System.ComponentModel.Description("BerichtTyp.Urlaubsuebersicht")]
        Urlaubsuebersicht = 20,
        [System.ComponentModel.Description("BerichtTyp.Detailbericht")]
        Detailbericht = 21,
        [System.ComponentModel.Description("BerichtTyp.Selektion_Eintraege")]
        Eintraege = 22,
        [System.ComponentModel.Description("BerichtTyp.MonatsKalendar")]
        MonatsKalendar = 23,
        [System.ComponentModel.Description("BerichtTyp.JahresKalendar")]
        JahresKalendar = 24,
        [System.ComponentModel.Description("BerichtTyp.Qualifikation")]
        Qualifikation = 25,
        [System.ComponentModel.Description("BerichtTyp.ResturlaubZumVerfallsdatum")]
        ResturlaubZumVerfallsdatum = 26,
        [System.ComponentModel.Description("BerichtTyp.FerienUrlaubPlanung")]
        BetriebsurlaubPlanung = 27,
        [System.ComponentModel.Description("BerichtTyp.Uberstunden")]
        Uberstunden = 28,
        [System.ComponentModel.Description("BerichtTyp.EigenschaftenVonUrlaub")]
        EigenschaftenVonUrlaub = 101,
        [System.ComponentModel.Description("BerichtTyp.ZeiterfassungMonats")]
        ZeiterfassungMonats = 201,
        [System.ComponentModel.Description("BerichtTyp.EmailTemplate")]
        EmailTemplate = 202,
        [System.ComponentModel.Description("BerichtTyp.ZEAbtteilungMonats")]
        ZEAbteilingMonats = 203,
        [System.ComponentModel.Description("BerichtTyp.ZEZuschlage")]
        ZEZuschlage = 204,
        [System.ComponentModel.Description("BerichtTyp.ZEZuschlageOnlyAZ")]
        ZEZuschlageOnlyAZ = 205,
        // Names the callers use; one named here after an existing member is another name for its value.
        MONATLICH_ANWESENHEIT_ABWESENHEIT = MonatlichAnwesenheitAbwesenheit,
        /// <summary>
        /// Each alias has its target's value; for example, MonatsberichtAnwesenheitenAbwesenheiten
        /// is 10. ToString or Enum.GetName on 10 yields only one of the three names sharing it, and
        /// the aliases carry no Description attribute.
        /// </summary>
        MonatsberichtAnwesenheitenAbwesenheiten = MonatlichAnwesenheitAbwesenheit,
        WOECHENTLICH_KLEINSTARBEITNEHMER = WochentlichKleinstarbeitnehmer,
        WochenberichtKleinstarbeitnehmer = WochentlichKleinstarbeitnehmer,
    }
}
