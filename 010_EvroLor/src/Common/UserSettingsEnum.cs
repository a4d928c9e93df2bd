namespace Evrolor.Common
{
    /// <summary>
    /// These keys have no Description, so anything that stores them by name uses the member name
    /// itself. Values are implicit and follow declaration order, so only appending at the end keeps
    /// stored numbers stable.
    /// </summary>
    public enum UserSettingsEnum
    {
        UM4_ClientVersion,
        UM4_LastLogIn,
        UM4_IPAddress,
        UM4_HostName,

        Suite_ClientVersion,
        Suite_LastLogIn,
        Suite_IPAddress,
        Suite_HostName,

        ZE_ClientVersion,
        ZE_LastLogIn,

        UM4_FILTER_ERW_TAGESDEFINITIONEN_VON,//Tagesdefinitionen die Eingabezeit überschreiten
        UM4_FILTER_ERW_TAGESDEFINITIONEN_BIS,//Tagesdefinitionen die Eingabezeit überschreiten
        UM4_SortBySurname,//MA sortieren nach Name
        UM4_SortByName,//MA sortieren nach Vorname   
        UM4_SortByPersNr,//MA sortieren nach Perso Nrr   
        UM4_SortByPosition,//MA sortieren nach Postions   
        UM4_ShowFullOrgUnitPath,//Vollständigen Organisaionspfad anzeigen   
        UM4_ColorLine,//Linien Color
        UM4_ColorFreeDays,//off Days Color
        UM4_ColorWorkDays,//work Days Color
        UM4_ColorSelectionLine,//Markierte Line Color
        ColorFlexGridPanels_Default,//Natural weiß
        ColorFlexGridPanels_Green,//Grün 
        ColorFlexGridPanels_Pink,//Rosa
        ColorFlexGridPanels_Orange,//Orange
        ColorFlexGridPanels_Blue,//Blau 

        TimePanelFontSize,//Font Größe
        TimePanelCellSize,//Zellegröße 
        TimePanelCellThickness,//Zellebreite 
        TimePanelLeftHeaderWidth,//Leftheader Breite

        UM4_PCE_Current_ShowTimeLineOnly,//PCE zeitachse Anzeigen
        UM4_PCE_Current_ShowCurrentYearOnly,//PCE Aktueller Jahr Anzeigen
        UM4_ShowCommentMarkers,//Kommentarindikator anzeigen
        UM4_ShowRejectedEntries,//Abgelehnte Einträge anzeigen
        SUITE_ShowCanceledEntries,//Stornierte Eintäge anzeigen
        UM4_ShowSubstitutions,//Vertretungen anzeigen
        UM4_ShowProjects,//Projekteintäge anzeigen
        UM4_ShowEntryEscapeDate,//Auflaufdatum 
        UM4_ShowPersonalNumber,//Personalnummer
        UM4_ShowEntryLabels,

        SUITE_KalendarStartTyp,//Startpanel typ, Monat, Uebersichten oder AE ansicht

        //PersonnelManager UM5 ergaenzung
        UM4_ManningLevel,
        UM4_ManningLevel_CountApplications,
        UM4_ManningLevel_CountHalfDays,
        UM4_ShowDeactivatedUsers,

        LAST_CREATED_ENTRY_TYPE,

        UM_ERW_ZEITDEF_AKTIV,//Erweiter Zeitdefinition aktiv MA-D-S
        SUITE_MAX_ARBEITS_ZEIS_AKTIV,//Maximal Arbeitzeit aktiv u Überstunden DO-UM4

        SUITE_ABT_AUSWAHL_HIERARCHISCH,


        ERSTE_DIALOG,//um4 uformang dialog gestartes

        GUI_TABRESSOURCEN_SPLITTER_W,//Tabelle Ressourcen Splitter Weite
        GUI_FLEXGRID_SPLITTER_ABT_W,//FlexGrid split Abteilung  Weite
        GUI_FLEXGRID_SPLITTER_ABT_H,//FlexGrid split abt Höhe
        GUI_FLEXGRID_SPLITTER_UNTEN_W,//FlexGrid split Untertelle Weite
        GUI_FLEXGRID_SPLITTER_UNTEN_H,//FlexGrid split Untertelle Höhe
        GUI_FLEXGRID_SplitterAllStateLeft,//Splitter rechts klapppen
        GUI_FLEXGRID_SplitterAllStateBottom,//Splitter unten, oben klappen
        GUI_FLEXGRID_MitarbeiterInformationenenPanel,// Enable/disable showing MA Informationen Panel

        SUITE_NUMBER_OFF_MONATS_FOR_DISPLAY,
        SUITE_NUMBER_OFF_MONATS_CALCULATION_TYP,//UserkonofurationenTab

        GUI_THEME_ORDINAL_NUMBER,//Hell, Blau, Schwarz Theme ordinal number

        //PrintCalendarDialog
        UM4_Month_SelectedDateList,
        UM4_Month_Checkedboxes,
        UM4_Month_LineHeight,
        UM4_PrintCalendars_FreeDaysColor,
        UM4_PrintCalendars_WorkDaysColor,
        UM4_Month_chkDisplayOrgUnits,
        UM4_Month_chkDisplayPersonalNumber,
        UM4_Month_chkIgnoreApplicationEntries,
        UM4_Month_chkLeaveColumn,
        UM4_Month_chkPlain,
        UM4_Month_chkPrintLegend,
        UM4_Month_chkPrintProjects,
        UM4_Month_chkPrintSickness,
        UM4_Month_chkPrintSubstitutes,
        UM4_Month_chkShowHolidays,
        UM4_Month_chkRemLeaveColumn,
        UM4_Month_chkSkipUserWithoutData,
        //PrintCalendarDialog

        //UM5 wndKundenProjekte
        wndKundenProjekte_Height,
        wndKundenProjekte_Width,
        wndMitarbeiterTypen_Height,
        wndMitarbeiterTypen_Width,
        wndProjektMitarbeiter_Height,
        wndProjektMitarbeiter_Width,
        WndMitarbeiter_WindowState,
        WndMitarbeiter_Height,
        WndMitarbeiter_Width,
        WndMProtokoll_WindowState,
        WndMProtokoll_Height,
        WndMProtokoll_Width,
        WndMProtokoll_Left,
        WndMProtokoll_Top,
        //UM5 wndKundenProjekte
        Suite_SynchronizeEntries,//Display synchronize entries label
        Suite_SynchronizingEntriesInterval,//Timer interval to synchronize entries label

        //wpf Dialog Phase UM5
        SelectDialog_isExpanded,

        //Ergänzung Kontro
        Annual_Leave,//Gesetzliche Urlaub anzeigen
        Annual_Leave_Anzahl_Tage,//Gesetzliche Urlaub Anzahl Tage anzeigen
        Annual_Leave_Anzahl_Stunden,//Gesetzliche Urlaub Anzahl Stunden anzeigen
        Genehmigte_Urlaube_anzeigen,//Genehmigte Urlaube anzeigen
        Annual_Leave_Zusatzurlaub,//Zusatzurlaub anzeigen
        Zusatzurlaub_Text,//Zusatzurlaub Text anzeigen

        /// <summary>
        /// "Swow" is part of the key name, so renaming it breaks any value stored by name.
        /// </summary>
        SwowMessageFromUser,//System nachricht zeigen
        SwowMessageToUser,//System nachricht zeigen
        ZE_LezteMonatBerechnung,//ZE Letzte Monate berechnung anzeigen
        /// <summary>
        /// Three keys are declared on one line. They still take consecutive implicit values in the
        /// order written.
        /// </summary>
        ZE_ExcelReportOnlySumRow,QuickNewGroupEntryDialogOpening,UserBild,
        // Further names the callers use, each with a value of its own.
        LastSchattenArbeitszeitsaldoUpdate,
        MaxArbeitsZeit_Checked,
    }
    /// <summary>
    /// This list's order is independent of the UM4_SortBy... preference keys above.
    /// </summary>
    public enum UserSortBy
    {
        Name,
        Surname,
        PersNr,
        Position
    }
}
