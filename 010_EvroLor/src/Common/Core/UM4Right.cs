using System.ComponentModel; 
namespace Evrolor.Common.Core
{
    /// <summary>
    /// coded Union of UserRights and PermissionIds
    /// </summary>
    public enum UM4Right
    {
        /// <summary>
        /// Sehen gelöschter Benutzer
        /// </summary>
        [Description("UM_USR_SHOW_DEACTIVATED")]
        SehenGeloeschteBenutzer = 1,
        /// <summary>
        /// Administrieren von Benutzern
        /// </summary>
        [Description("UM_ADM_USERS")]
        AdministrierenBenutzer = 2,
        /// <summary>
        /// Administrieren von Lizenzen
        /// </summary>
        [Description("UM_ADM_LICENSES")]
        UM_ADM_LICENSES = 3,
        /// <summary>
        /// Administrieren von globalen Einstellungen
        /// </summary>
        [Description("UM_ADM_GLOBALSETTINGS")]
        AdministrierenGlobaleEinstellungen = 4,
        /// <summary>
        /// Administrieren von Abwesenheitstypen
        /// </summary>
        [Description("UM_ADM_CALENDAR_ENTRY_TYPES")]
        AdministrierenAnAbwesenheitstypen = 5,
        /// <summary>
        /// Administrieren von Projekten
        /// </summary>
        [Description("UM_ADM_PROJECTS")]
        AdministrierenProjekte = 6,
        /// <summary>
        /// Administrieren von Datumlisten
        /// </summary>
        [Description("UM_ADM_DATELISTS")]
        AdministrierenDatumListen = 7,
        /// <summary>
        /// Administrieren von Berichten
        /// </summary>
        [Description("UM_REPORTS")]
        AdministrierenBerichte = 8,
        /// <summary>
        /// Administrieren von Print erlauben bei Benutzern
        /// </summary>
        [Description("UM_USR_ALLOW_PRINT")]
        AdministrierenPrintErlaubenBenutzer = 9,
        /// <summary>
        /// Administrieren von Überstunden
        /// </summary>
        [Description("UM_ADM_OVERTIME")]
        AdministrierenUeberstunden = 11,

        /// <summary>
        /// Dürfen Mitarbeiter nur Abwesend/Anwesend Abfragen durchführen
        /// </summary>
        [Description("UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY")]
        UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY = 12,
        /// <summary>
        /// Dürfen alle Zeitereignisse von der Geltungsbereich geändert werden.
        /// </summary>
        [Description("UM_ENTRY_CHANGE_ALL")]
        UM_ENTRY_CHANGE_ALL = 13,

        /// <summary>
        /// Description strings of these entries are the stored permission keys, so renaming a
        /// member is harmless but changing a string or a number breaks existing grants.
        /// </summary>
        [Description("UM_USR_RESTRICTED_TIMELINE")]
        UM_USR_RESTRICTED_TIMELINE = 14,

        /// <summary>
        /// Anzeige nur des eigenen Organisation wird verwendet
        /// </summary>
        [Description("UM_OWN_ORGUNIT_VISIBLE")]
        UM_OWN_ORGUNIT_VISIBLE = 15,

        /// <summary>
        /// Values are explicit and skip 10, so new rights must take a fresh number rather than
        /// reuse a gap or renumber.
        /// </summary>
        [Description("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED")]
        UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED = 16,

        /// <summary>
        /// Bei der Create jeder Organisation wird eine Organisation-All Baum erstellt
        /// </summary>
        [Description("UM_ORG_SHOW_ALL_ORG_ON")]
        UM_ORG_SHOW_ALL_ORG_ON = 17,

        /// <summary>
        /// Einträge-Verwaltung, beim ändern des Einträge wird der Benutzer auch als Beantrager gesetzt.
        /// </summary>
        [Description("UM_USR_CAN_CHANGE_APPLICANT")]
        UM_USR_CAN_CHANGE_APPLICANT = 18,

        /// <summary>
        /// Einträge-Verwaltung, für die Wochenansicht wird auch halbe Tage erlaubt
        /// </summary>
        [Description("UM_ENTRY_HALF_DAYS_ALLOWED")]
        UM_ENTRY_HALF_DAYS_ALLOWED = 19,

        /// <summary>
        /// Berechtigung zu Datumsliste
        /// </summary>
        [Description("UM_DATEBARS_ADMINISTRATION")]
        UM_DATEBARS_ADMINISTRATION = 20,

        /// <summary>
        /// Anzeige der Krankheit Information für Bearbeiter
        /// </summary>
        [Description("UM_ENTRY_USR_CAN_VIEW_SICKNESS")]
        UM_ENTRY_USR_CAN_VIEW_SICKNESS  = 21,

        /// <summary>
        /// The number is the persisted identifier and the Description text is the key other code
        /// looks up; keep both stable.
        /// </summary>
        [Description("UM_ENTRY_CHANGE_DEACTIVATED")]
        UM_ENTRY_CHANGE_DEACTIVATED = 22,

        /// <summary>
        /// No XML summary exists for this right; its meaning rests only on the Description key.
        /// </summary>
        [Description("UM_TA_CAN_ALLOWED_ALL")]
        UM_TA_CAN_ALLOWED_ALL = 23,

        /// <summary>
        /// Entries 24 to 26 carry no summary; the Description key is the only meaning given here.
        /// </summary>
        [Description("UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES")]
        UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES = 24,
        /// <summary>
        /// Own-overtime editing is a separate right from unit-wide overtime editing below.
        /// </summary>
        [Description("UM_ENTRY_EDIT_OWN_OVERTIME")]
        UM_ENTRY_EDIT_OWN_OVERTIME = 25,
        /// <summary>
        /// Unit-wide overtime editing is granted independently of the own-overtime right above.
        /// </summary>
        [Description("UM_ENTRY_EDIT_UNIT_OVERTIME")]
        UM_ENTRY_EDIT_UNIT_OVERTIME = 26,

        /// <summary>
        /// Reporte, Planing
        /// </summary>
        [Description("UM_REPORTS_PLANING")]
        UM_REPORTS_PLANING = 27,
        /// <summary>
        /// Adminsitrieren von Filter.
        /// </summary>
        [Description("UM_ADM_FILTER")]
        UM_ADM_FILTER = 28,
        /// <summary>
        /// Administrieren von globalen Einstellungen
        /// </summary>
        [Description("ZE_ADM_GLOBALSETTINGS")]
        ZE_ADM_GLOBALSETTINGS = 29,

        /// <summary>
        /// The value 30 is persisted; append later rights after it instead of inserting in between.
        /// </summary>
        [Description("UM_ADM_MAY_CARD_ID_ADD")]
        UM_ADM_MAY_CARD_ID_ADD=30,




    }




}
