/*
 * Declares the keys of global settings as one enum whose members take implicit values counting
 * from 0 in declared order. Every member up to INFOBOARD_IST_AKTIV carries a Description text,
 * which for most members is the member name itself. The grouping comments only label runs of
 * members and do not affect any value. Because no member has an explicit value, each member's
 * number equals the count of members declared before it, so the position of every line matters.
 */
using System;
using System.ComponentModel;

namespace Evrolor.Common
{
    /// <summary>
    /// default(UM4GlobaleEinstellung) is 0, which is CALCULATE_APPLICATIONS, so an unset field of
    /// this type reads as that setting rather than as no setting. Casting an int to this type
    /// accepts any number, including ones past the last member, without error.
    /// </summary>
    public enum UM4GlobaleEinstellung
    {
        //Kalkulation Optionen
        [Description("CALCULATE_APPLICATIONS")]
        CALCULATE_APPLICATIONS,
        /// <summary>
        /// CALCULATE_APPLICATIONS is 0 and ROUND_LEAVE is 1. Adding a member between them would
        /// make ROUND_LEAVE 2 and shift every later member up by one, so a number kept from before
        /// the change would then name a different setting.
        /// </summary>
        [Description("ROUND_LEAVE")]        
        ROUND_LEAVE,
        [Description("OVERTIME_MODULE")]
        OVERTIME_MODULE,
        [Description("SHIFT_MODULE")]
        SHIFT_MODULE,
        //Vorgesetztenrechte
        [Description("LEADER_MAY_EDIT_OWN_PROPS")]
        LEADER_MAY_EDIT_OWN_PROPS,
        [Description("LEADER_MAY_APPROVE_OWN_ENTRIES")]
        LEADER_MAY_APPROVE_OWN_ENTRIES,
        [Description("LEADER_MAY_CHANGE_UNIT_PROPS")]
        LEADER_MAY_CHANGE_UNIT_PROPS,
        [Description("LEADER_MAY_EDIT_EMP_PROPS")]
        LEADER_MAY_EDIT_EMP_PROPS,

        //Vertreterrechte
        [Description("DEPUTY_PERMISSION_INHERITANCE")]
        DEPUTY_PERMISSION_INHERITANCE,
        [Description("TA_CAN_EDIT_EMPS")]
        TA_CAN_EDIT_EMPS,
        [Description("PERMISSION_INHERITANCE")]
        PERMISSION_INHERITANCE,
        [Description("PERMISSION_INHERITANCE_MAIL")]
        PERMISSION_INHERITANCE_MAIL,
        [Description("DEPUTY_MUST_APPROVE")]
        DEPUTY_MUST_APPROVE,

        //Konfliktmanagement
        [Description("REMAINING_LEAVE_OVERRUN")]
        REMAINING_LEAVE_OVERRUN,
        [Description("SHOW_BIRTHDAYS")]
        SHOW_BIRTHDAYS,
        [Description("SHOW_JUBILEES")]
        SHOW_JUBILEES,
        /// <summary>
        /// The Description text here is SHOW_ADD_MONTH_WEBMODUL, longer than the member name. Code
        /// that keys on the member name and code that keys on the Description text therefore arrive
        /// at different strings for value 16.
        /// </summary>
        [Description("SHOW_ADD_MONTH_WEBMODUL")]
        SHOW_ADD_MONTH_WEB,
        [Description("VOR_VERFALL_ANZEIGEN")]
        VOR_VERFALL_ANZEIGEN,
        [Description("ALLOW_HALF_DAY_ENTRIES")]
        ALLOW_HALF_DAY_ENTRIES,
        [Description("DISABLE_AUTOMATIC_UPDATES")]
        DISABLE_AUTOMATIC_UPDATES,
        [Description("GLOBAL_SYNCHRONIZATION")]
        GLOBAL_SYNCHRONIZATION,
        [Description("NOTIFY_ALL_ALS")]
        NOTIFY_ALL_ALS,
        [Description("REMAINING_LEAVE_EXCEEDING_ACTION")]
        REMAINING_LEAVE_EXCEEDING_ACTION,
        [Description("DEPUTY_ENTRY_COLLISION_ACTION")]
        DEPUTY_ENTRY_COLLISION_ACTION,
        [Description("QUALIFIKATIONENE_COLLISION_ACTION")]
        QUALIFIKATIONENE_COLLISION_ACTION,
        [Description("ABSENCE_EXCLUSION_ACTION")]
        ABSENCE_EXCLUSION_ACTION,
        [Description("OUTSIDE_OF_EMPLOYMENT_DATES_ACTION")]
        OUTSIDE_OF_EMPLOYMENT_DATES_ACTION,
        [Description("OVERTIME_EXCEEDING_ACTION")]
        OVERTIME_EXCEEDING_ACTION,
        [Description("OVERTIME_OVERCHARGE_LIMIT")]
        OVERTIME_OVERCHARGE_LIMIT,
        [Description("SEND_ENTRY_CONFIRMATION")]
        SEND_ENTRY_CONFIRMATION,
        [Description("SEND_DEPUTY_MESSAGE_AFTER_APPROVAL")]
        SEND_DEPUTY_MESSAGE_AFTER_APPROVAL,
        [Description("REQUIRE_APPROVAL_BY_ABSENT")]
        REQUIRE_APPROVAL_BY_ABSENT,

        //Photo Optionen
        [Description("PICTURE_DO_NOT_SHOW")]
        PICTURE_DO_NOT_SHOW,
        [Description("PICTURE_SHOW_USER_DEFINED")]
        PICTURE_SHOW_USER_DEFINED,
        [Description("PICTURE_SHOW_COMMON")]
        PICTURE_SHOW_COMMON,
        [Description("PICTURE_LENGTH")]
        PICTURE_LENGTH,

        //Network Path for Update
        [Description("UM_NETWORK_UPDATE")]
        UM_NETWORK_UPDATE,
        [Description("UM_NETWORK_UPDATE_PATH")]
        UM_NETWORK_UPDATE_PATH,
        [Description("UM_NETWORK_UPDATE_PARAMETER")]
        UM_NETWORK_UPDATE_PARAMETER,
        [Description("UM_NETWORK_UPDATE_VERSION")]
        UM_NETWORK_UPDATE_VERSION,

        //Domain Server IP-Address
        [Description("EWS_SERVER")]
        EWS_SERVER,
        [Description("EWS_EXT_SERVER")]
        EWS_EXT_SERVER,
        [Description("EWS_SERVER_VERSION")]
        EWS_SERVER_VERSION,
        [Description("DOMAIN_SERVER")]
        DOMAIN_SERVER,
        [Description("EWS_USERNAME")]
        EWS_USERNAME,
        [Description("EWS_PASSWORD")]
        EWS_PASSWORD,
        [Description("EWS_DOMAIN")]
        EWS_DOMAIN,
        [Description("EWS_PRIMARY_DC")]
        EWS_PRIMARY_DC,

        [Description("JAHRESURLAUB_STAND")]
        JAHRESURLAUB_STAND,
        [Description("ANNUAL_LEAVE")]
        ANNUAL_LEAVE, //Jahresurlaub

        [Description("ANNUAL_LEAVE_BEI_TAGE")]
        ANNUAL_LEAVE_BEI_TAGE,

        [Description("ANNUAL_LEAVE_BEI_STUNDEN")]
        ANNUAL_LEAVE_BEI_STUNDEN,

        [Description("ANNUAL_LEAVE_ANZAHL_TAGE")]
        ANNUAL_LEAVE_ANZAHL_TAGE,

        [Description("ANNUAL_LEAVE_ANZAHL_STUNDEN")]
        ANNUAL_LEAVE_ANZAHL_STUNDEN,

        [Description("ERWEITERTE_JAHRESURLAUB")]
        ERWEITERTE_JAHRESURLAUB, //Jahresurlaub

        [Description("DEFAULT_EMPLOYEE_REGION")]
        DEFAULT_EMPLOYEE_REGION,//Standard Staat für die MA

        [Description("ANNUAL_LEAVE_EXPIRATION")]
        ANNUAL_LEAVE_EXPIRATION,
        [Description("PICTURE_COMMON_PATH")]
        PICTURE_COMMON_PATH,

        [Description("ERW_TAGESDEFINITIONEN_AKTIV")]
        ERW_TAGESDEFINITIONEN_AKTIV,

        //Default Filter Las Offenen 
        [Description("STANDARD_FILTER_ERW_TAGESDEFINITIONEN_VON")]
        STANDARD_FILTER_ERW_TAGESDEFINITIONEN_VON,

        //Default Filter Las Offenen 
        [Description("STANDARD_FILTER_ERW_TAGESDEFINITIONEN_BIS")]
        STANDARD_FILTER_ERW_TAGESDEFINITIONEN_BIS,

        [Description("SCHICHT_FEIERTAGE_BACKGROUND_COLOR")]
        SCHICHT_FEIERTAGE_BACKGROUND_COLOR,

        [Description("SCHICHT_FEIERTAGE_KURZBEZEICHNUNG")]
        SCHICHT_FEIERTAGE_KURZBEZEICHNUNG,

        /// <summary>
        /// From SCHICHT_FEIERTAGE_TAGESZEIT_VON at 63 down to the afternoon pair at 69 and 70, each
        /// VON key is directly followed by its BIS key. Each pair holds two consecutive values, and
        /// the two ends are kept under separate keys.
        /// </summary>
        [Description("SCHICHT_FEIERTAGE_TAGESZEIT_VON")]
        SCHICHT_FEIERTAGE_TAGESZEIT_VON,

        [Description("SCHICHT_FEIERTAGE_TAGESZEIT_BIS")]
        SCHICHT_FEIERTAGE_TAGESZEIT_BIS,

        [Description("SCHICHT_EINTRAG_ALLDAY_TAGESZEIT_VON")]
        SCHICHT_EINTRAG_ALLDAY_TAGESZEIT_VON,

        [Description("SCHICHT_EINTRAG_ALLDAY_TAGESZEIT_BIS")]
        SCHICHT_EINTRAG_ALLDAY_TAGESZEIT_BIS,

        [Description("SCHICHT_EINTRAG_MORNING_TAGESZEIT_VON")]
        SCHICHT_EINTRAG_MORNING_TAGESZEIT_VON,

        [Description("SCHICHT_EINTRAG_MORNING_TAGESZEIT_BIS")]
        SCHICHT_EINTRAG_MORNING_TAGESZEIT_BIS,

        [Description("SCHICHT_EINTRAG_AFTERNOON_TAGESZEIT_VON")]
        SCHICHT_EINTRAG_AFTERNOON_TAGESZEIT_VON,

        [Description("SCHICHT_EINTRAG_AFTERNOON_TAGESZEIT_BIS")]
        SCHICHT_EINTRAG_AFTERNOON_TAGESZEIT_BIS,
        [Description("ZE_STARTZEIT_MA_INITIALISIERT")]
        ZE_STARTZEIT_MA_INITIALISIERT,

        [Description("START_OF_BUSINESS_YEAR")]
        START_OF_BUSINESS_YEAR,

        [Description("PERSONAL_STRENGTH_CALCAPP")]
        PERSONAL_STRENGTH_CALCAPP,

        [Description("PERSONAL_STRENGTH_HALFDAYS")]
        PERSONAL_STRENGTH_HALFDAYS,

        [Description("WORKDAYSHADOW_ISAKTIVIERT")]
        WORKDAYSHADOW_ISAKTIVIERT,

        [Description("WORKDAYSHADOW_ANZAHL_MONATE")]
        WORKDAYSHADOW_ANZAHL_MONATE,

        [Description("WORKDAYSHADOW_GEFUELLTE_ERSTESDATUM")]
        WORKDAYSHADOW_GEFUELLTE_ERSTESDATUM,

        [Description("WORKDAYSHADOW_GEFUELLTE_LETZTESDATUM")]
        WORKDAYSHADOW_GEFUELLTE_LETZTESDATUM,

        [Description("VORRANG_FEIERTAFE_VOR_SCHICHTEN")]
        VORRANG_FEIERTAFE_VOR_SCHICHTEN,

        [Description("VORRANG_SONNTAG_VOR_SCHICHTEN")]
        VORRANG_SONNTAG_VOR_SCHICHTEN,

        [Description("KUNDENLOGO_LARGEDATA_ID")]
        KUNDENLOGO_LARGEDATA_ID,

        [Description("KUNDENLOGO_STRETCH")]
        KUNDENLOGO_STRETCH,

        [Description("KUNDENLOGO_BACKGROUND")]
        KUNDENLOGO_BACKGROUND,

        [Description("SHADOWTABELLE_IS_ON")]
        SHADOWTABELLE_IS_OFF,

        /// <summary>
        /// A comment between an attribute and its member does not detach the attribute, so this
        /// Description still belongs to SUITE_INIT_PARAM, value 85.
        /// </summary>
        [Description("SUITE_INIT_PARAM")]
        //SuiteInitParam, ANGEPAST!!!!
        SUITE_INIT_PARAM,

        /// <summary>
        /// This member, value 86, has the same Description text as SUITE_INIT_PARAM at 85. The text
        /// alone therefore cannot tell the two apart, while their names and numbers differ.
        /// </summary>
        [Description("SUITE_INIT_PARAM")]
        //SuiteInitParam, ANGEPAST  UM5 NICHT VOLLSTÄNDIG!!!!
        SUITE_INCOMPLETELY_PARAM,

        //BerichtsPath
        [Description("SUITE_BERICHTS_PFAD")]
        SUITE_BERICHTS_PFAD,

        //Full Mail Template
        [Description("SUITE_MAILVORLAGE_VOLL")]
        SUITE_MAILVORLAGE_VOLL,

        //Part historischen AZ alte
        [Description("SUITE_HISTORISCHE_AZ_ALT")]
        SUITE_HISTORISCHE_AZ_ALT,

        //Global Start wenn alle Termine offen
        [Description("SUITE_GLOBAL_START_DATUM")]
        SUITE_GLOBAL_START_DATUM,

        //Anzeigen Perioden fruher als SUITE_GLOBAL_START_DATUM
        [Description("SUITE_FRUEHER_PERIOD_ANZEIGEN")]
        SUITE_FRUEHER_PERIOD_ANZEIGEN,

        //Show New Message in Form
        [Description("SUITE_VERSION_NEW_MESSAGE")]
        SUITE_VERSION_NEW_MESSAGE,

        //New Version
        [Description("SUITE_VERSION_NEW")]
        SUITE_VERSION_NEW,

        //Min Version
        [Description("SUITE_VERSION_MIN")]
        SUITE_VERSION_MIN,

        [Description("SUITE_JAHRESURLAUB_ERWEITERTE_AKTIVIERT")]
        SUITE_JAHRESURLAUB_ERWEITERTE_AKTIVIERT,

        [Description("SUITE_CHECK")]
        SUITE_CHECK,

        /// <summary>
        /// From here to ASISTENT_CAN_ZE_PROJECT_EDIT, LEADER_ and ASISTENT_ keys alternate over the
        /// values 97 to 104. Each LEADER_ key is odd and its ASISTENT_ partner sits one above it.
        /// </summary>
        [Description("LEADER_CAN_ZE_ENTRY_VIEW")]
        LEADER_CAN_ZE_ENTRY_VIEW,

        [Description("ASISTENT_CAN_ZE_ENTRY_VIEW")]
        ASISTENT_CAN_ZE_ENTRY_VIEW,

        [Description("LEADER_CAN_ZE_ENTRY_EDIT")]
        LEADER_CAN_ZE_ENTRY_EDIT,

        [Description("ASISTENT_CAN_ZE_ENTRY_EDIT")]
        ASISTENT_CAN_ZE_ENTRY_EDIT,

        [Description("LEADER_CAN_OWN_ZE_ENTRY_EDIT")]
        LEADER_CAN_OWN_ZE_ENTRY_EDIT,

        [Description("ASISTENT_CAN_OWN_ZE_ENTRY_EDIT")]
        ASISTENT_CAN_OWN_ZE_ENTRY_EDIT,

        [Description("LEADER_CAN_ZE_PROJECT_EDIT")]
        LEADER_CAN_ZE_PROJECT_EDIT,

        [Description("ASISTENT_CAN_ZE_PROJECT_EDIT")]
        ASISTENT_CAN_ZE_PROJECT_EDIT,

        [Description("DEPUTY_BEFORE_DEACTIVATE")]
        DEPUTY_BEFORE_DEACTIVATE,
        [Description("SUITE_VERSION_CHECK")]
        SUITE_VERSION_CHECK,
        [Description("SUITE_AKTUELLE_JAHR")]
        SUITE_AKTUELLE_JAHR,
        [Description("MANUAL_ENTRY_TYPES_SHOW")]
        MANUAL_ENTRY_TYPES_SHOW,
        [Description("WENN_KEIN_GENEHMIGER_ANWESEND")]
        WENN_KEIN_GENEHMIGER_ANWESEND,
        [Description("SERIEN_ENTRY_NO_NOTIF")]
        SERIEN_ENTRY_NO_NOTIF,

        [Description("IS_ENTRY_ALWAYS_REQUEST")]
        IS_ENTRY_ALWAYS_REQUEST,


        [Description("EXTENDED_LOG")]
        EXTENDED_LOG,

        [Description("NEED_TEST_USER_SAVE_METHODS")]
        NEED_TEST_USER_SAVE_METHODS,

        [Description("SUITE_COPY_REGDATA_TOSQL_STATUS")]
        SUITE_COPY_REGDATA_TOSQL_STATUS,

        [Description("SUITE_COPY_REGDATA_TOFILE_STATUS")]
        SUITE_COPY_REGDATA_TOFILE_STATUS,

        [Description("EMAIL_TEMPALTE_MIGRATION")]
        EMAIL_TEMPALTE_MIGRATION,

        [Description("DEFAULT_CALENDARENTRYTYP_ID")]
        DEFAULT_CALENDARENTRYTYP_ID,

        [Description("CARD_ID_FORMAT")]
        CARD_ID_FORMAT,
        [Description("CARD_ID_HEX_REVERSED")]
        CARD_ID_HEX_REVERSED,
        [Description("SYNC_LAST_START")]
        SYNC_LAST_START,

        [Description("ARBEIT_SALDO_SQL_PFLEGEN_NEED")]
        ARBEIT_SALDO_SQL_PFLEGEN_NEED,

        [Description("FREIZEITAUSGLEICH__IST_FIX")]
        FREIZEITAUSGLEICH__IST_FIX,

        [Description("IMORT_EAU_KRANK")]
        IMORT_EAU_KRANK,
        /// <summary>
        /// The four SHOW_IN_COMMENT_SOURCE_ keys take consecutive values 124 to 127. Each is a
        /// separate member, so each can be set apart from the others.
        /// </summary>
        [Description("SHOW_IN_COMMENT_SOURCE_APP_INFO")]
        SHOW_IN_COMMENT_SOURCE_APP_INFO,
        [Description("SHOW_IN_COMMENT_SOURCE_IP_ADDRESS")]
        SHOW_IN_COMMENT_SOURCE_IP_ADDRESS,
        [Description("SHOW_IN_COMMENT_SOURCE_DEVICE_NAME")]
        SHOW_IN_COMMENT_SOURCE_DEVICE_NAME,
        [Description("SHOW_IN_COMMENT_SOURCE_GERET_TYP")]
        SHOW_IN_COMMENT_SOURCE_GERET_TYP,

        [Description("WIN_DATA_DARF")]
        WIN_DATA_DARF,
        [Description("ANFANGS_MAX_ZEIT")]
        ANFANGS_MAX_ZEIT,
        /// <summary>
        /// INFOBOARD_IST_AKTIV, at 130, is the last member with a Description. New members appended
        /// after GUELTIGKEITSBEREICH_KHM, which is 135, leave every existing value unchanged.
        /// </summary>
        [Description("INFOBOARD_IST_AKTIV")]
        INFOBOARD_IST_AKTIV,
        // Further names the callers use, each with a value of its own.
        Berichtspfad,
        /// <summary>
        /// Berichtspfad and the members from here on carry no Description attribute, so a lookup of
        /// that attribute on values 131 to 135 finds none. Berichtspfad, at 131, is a separate
        /// member from SUITE_BERICHTS_PFAD at 87 and does not share its value.
        /// </summary>
        DT_STARTWERT_BUCHUNGSTYP,
        GUELTIGKEITSBEREICH_EL_ABTEILUNGSLEITER,
        GUELTIGKEITSBEREICH_EL_SACHGEBIETSLEITER,
        GUELTIGKEITSBEREICH_KHM,
    }
    
}
