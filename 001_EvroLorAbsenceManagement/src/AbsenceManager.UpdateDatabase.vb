' Brings the database structure and stored data up to the running assembly's version.
' UpdateDatabase reads the stored MGR_VERSION global parameter, runs AllwaysUpdate on every call,
' and returns early once the stored version is at least the assembly version. Otherwise each
' versioned step runs when the stored version is below its threshold, and a missing version counts
' as older than all of them. The current assembly version is written last, so later calls at that
' version skip the steps.
Partial Public Class AbsenceManager
#Region "Public Methods"

#Region "Update DB"


    ''' <summary>
    ''' Updates the database structure form a previous version, beginning from 1.1.0.8
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateDatabase(Optional ByVal dbUpdate As Boolean = False)
        Dim query As String = String.Empty
        'Anpassen der Werte für die SYS_AUTH_DESCRIPTION Tabelle

        If GetGlobalParameter("LEGACY_RECALCULATED", False) = "1" Then
            RecalculateAllCarriedLeave(2017, False)
            Me.SetGlobalParameter("LEGACY_RECALCULATED", "0")
        End If

        Dim currentVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim dbversion As String = GetGlobalParameter("MGR_VERSION", False)
        Dim dbVserionObj As Version = Nothing

        AllwaysUpdate(dbUpdate)

        If Not dbversion = String.Empty Then
            dbVserionObj = New Version(dbversion)
            If dbVserionObj >= currentVersion Then Return
        End If

        CalendarEntryDaysUpdate()

        If IsNothing(dbVserionObj) OrElse dbVserionObj < New Version("1.1.0.8") Then
            FixNewYearsDay()
            FixRemainingLeaveOfFutureYears(Date.Now.Year)
        End If

        If IsNothing(dbVserionObj) OrElse dbVserionObj < New Version("1.1.0.11") Then
            RecalculateYearsData()
        End If

        If IsNothing(dbVserionObj) OrElse dbVserionObj < New Version("1.1.0.18") Then
            query = My.Resources.MSSQL_UpdateAuthDescription
            _connection.ThreadSafeQueryCommand(query, True)
            ' Eine neue Spalte exchangeSyncOwnInPublic in die Tabelle 'User' einbauen
            'Query string für neue Spalte zusammenstellen
            If Not DatabaseFieldExists("User", "exchangeSyncOwnInPublic") Then
                query = My.Resources.MSSQL_UpdateUser_ExchOwnInPublic
                _connection.ThreadSafeQueryCommand(query, True)
            End If

        End If

        If IsNothing(dbVserionObj) OrElse dbVserionObj < New Version("1.2.0.0") Then
            SetOldYearsToManuallySet()
            RecalculateAllCarriedLeave(2017, False)
            Me.SetGlobalParameter("LEGACY_RECALCULATED", "0")
        End If


        If IsNothing(dbVserionObj) OrElse dbVserionObj < New Version("1.3.0.1") Then

            Dim datelist As Utils.DateListCollection = Me.GetHolidays(0UL, False, True)

            For Each region As Utils.Datelist In datelist
                ' Names are matched case-insensitively in German or English, and matching regions
                ' get the one-off 31 October 2017 holiday without deducting vacation.
                If String.Equals(region.DateListName, "deutschland", StringComparison.CurrentCultureIgnoreCase) OrElse String.Equals(region.DateListName, "germany", StringComparison.CurrentCultureIgnoreCase) Then

                    Dim refo As New Utils.CalendarDate
                    refo.Name = "Reformationstag 2017"
                    refo.CalendarDateType = "FIXED_DATE"
                    refo.VacationSubtractionValue = 0
                    refo.DateValue = New Date(2017, 10, 31)
                    Me.SetRegionHoliday(refo, region.DateListID)
                End If
            Next
        End If

        If dbversion = String.Empty OrElse New Version(dbversion) < New Version("1.0.61.0") Then
            Try
                query = My.Resources.MSSQL_AdjustVacationLimit1900Values
                _connection.ThreadSafeQueryCommand(query, True)
            Catch ex As Exception
                Utils.Data.BL.AppLogManager.[Error](ex, Utils.LogAppModul.None)
                Exit Try
            End Try
        End If

        AddUserZeroUnitAssociation()

        ' An exception from any earlier uncaught step skips this write, so the steps run again on
        ' the next call.
        SetGlobalParameter("MGR_VERSION", currentVersion.ToString)
    End Sub


#End Region

#End Region

#Region "Private Methods"

#End Region

End Class
