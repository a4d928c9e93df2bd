' Writes absence-management master data to the database: calendar entry types, users, user
' attributes, memberships and priorities in organisational units, work-day schedules and
' organisational units. Each public Set method either calls a stored procedure or fills an SQL
' text template for the connection's engine. Only SQL Server is handled; any other engine throws
' NotImplementedException before anything is written. Most database failures are caught, logged
' through AppLogManager and reported as False, 0 or -1. SetCalendarEntryType clears _calEntryCache
' and SetOrganisationalUnit reloads the authorised units, so later reads in this class see the new
' data.
Imports ICSharpCode.SharpZipLib
Imports System.Drawing
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.SqlClient
Imports EvroLor.Utils.Data.BL

Partial Public Class AbsenceManager

#Region " Private Fields "

    'Caches

#End Region

#Region " Public Methods "

    ''' <summary>Setzt einen Abwesenheitstyp (wird neu erzeugt, ausser die UID wird mitgegeben) und gibt die UID zurück</summary>
    ''' <param name="entryType">AbsencenType-Objekt, dessen Eigenschaften in die Datenbank geschrieben werden.</param>
    ''' <returns>ID des Geschriebenen Abwesenheitstyps</returns>
    Public Function SetCalendarEntryType(entryType As Utils.CalendarEntryType) As Integer
        ' Each Boolean flag of the entry type becomes 0 or 1 for a bit parameter. multiApproval is
        ' never taken from entryType, so @multipleApproval is always sent as 0.
        Dim isAbsence As Integer = 0
        ' visible starts as DBNull.Value and is replaced only when Visible compares equal to True
        ' or to False, so the procedure receives NULL if neither comparison matches.
        Dim visible As Object = DBNull.Value
        Dim planMode As Integer = 0
        Dim multiApproval As Integer = 0
        Dim fullAssistantRights As Integer = 0
        Dim outOfOfficeMail As Integer = 0
        Dim doExchangeEntry As Integer = 0
        Dim sendMail As Integer = 0

        If entryType.IsAbsence Then isAbsence = 1
        If entryType.Visible = True Then visible = 1
        If entryType.Visible = False Then visible = 0
        If entryType.PlanMode Then planMode = 1
        If entryType.FullAssistantRights Then fullAssistantRights = 1
        If entryType.OutOfOfficeMail Then outOfOfficeMail = 1
        If entryType.DoExchangeEntry Then doExchangeEntry = 1
        If entryType.SendEmail Then sendMail = 1
        'deputyActivation
        Dim deputyActivation As Integer = entryType.DeputyActivation
        ' The collision type is fixed to "OFF". limitValue is DBNull.Value and serves as the NULL
        ' fallback for @sollZeit.
        Dim collisionType As String = "OFF"
        Dim limitValue As Object = DBNull.Value

        ' A separate connection is built from _connection's connection string and is closed in the
        ' Finally block. Open sits outside the Try, so a failure to connect reaches the caller
        ' instead of being logged.
        Dim srvConn As New SqlConnection(_connection.ConnectionString)
        srvConn.Open()
        Try
            Dim srvCmd As New SqlCommand
            srvCmd.Connection = srvConn

            srvCmd.CommandText = "SetCalendarEntryTypeV4"
            srvCmd.Parameters.Clear()

            ' The entry type's own ID goes to the procedure together with every property. The
            ' procedure's scalar result is returned as the written ID.
            srvCmd.Parameters.Add("@calendarEntryTypeID", SqlDbType.Int).Value = entryType.ID
            srvCmd.Parameters.Add("@calendarEntryType", SqlDbType.NVarChar).Value = entryType.AbsName
            srvCmd.Parameters.Add("@calendarEntryClassID", SqlDbType.VarChar).Value = entryType.CalClass
            srvCmd.Parameters.Add("@calendarEntryCollisionTypeID", SqlDbType.VarChar).Value = collisionType
            srvCmd.Parameters.Add("@isAbsence", SqlDbType.Bit).Value = isAbsence
            srvCmd.Parameters.Add("@visible", SqlDbType.Bit).Value = visible
            srvCmd.Parameters.Add("@planMode", SqlDbType.Bit).Value = planMode
            srvCmd.Parameters.Add("@multipleApproval", SqlDbType.Bit).Value = multiApproval
            srvCmd.Parameters.Add("@fullAssistantRights", SqlDbType.Bit).Value = fullAssistantRights
            srvCmd.Parameters.Add("@outOfOfficeEmail", SqlDbType.Bit).Value = outOfOfficeMail
            srvCmd.Parameters.Add("@doExchangeEntry", SqlDbType.Bit).Value = doExchangeEntry
            ' ChargeValue, DayValue and HourValue are sent as Float parameters rather than
            ' formatted text, so the decimal separator of the current culture plays no part.
            srvCmd.Parameters.Add("@chargeValue", SqlDbType.Float).Value = entryType.ChargeValue
            srvCmd.Parameters.Add("@foreColor", SqlDbType.Int).Value = entryType.ForeColor
            srvCmd.Parameters.Add("@backColor", SqlDbType.Int).Value = entryType.BackColor
            srvCmd.Parameters.Add("@calendarEntryDayTypeID", SqlDbType.VarChar).Value = entryType.DayTypeX
            'dayValue / hourValue
            'als Zahl übergeben, unabhängig von der Kultur
            srvCmd.Parameters.Add("@dayValue", SqlDbType.Float).Value = entryType.DayValue
            srvCmd.Parameters.Add("@hourValue", SqlDbType.Float).Value = entryType.HourValue
            srvCmd.Parameters.Add("@shortName", SqlDbType.NVarChar).Value = entryType.ShortName
            srvCmd.Parameters.Add("@sendMail", SqlDbType.Bit).Value = sendMail
            srvCmd.Parameters.Add("@requestMode", SqlDbType.Bit).Value = If(entryType.RequestMode, 1, 0)
            srvCmd.Parameters.Add("@approvalRequired", SqlDbType.Bit).Value = If(entryType.ApprovalRequired, 1, 0)
            srvCmd.Parameters.Add("@ignoreVisibleALTA", SqlDbType.Bit).Value = If(entryType.IgnoreVisibleALTA, 1, 0)
            srvCmd.Parameters.Add("@sortingNumber", SqlDbType.Int).Value = entryType.SortingNumber
            srvCmd.Parameters.Add("@prioritaet", SqlDbType.Int).Value = entryType.prioritaet
            srvCmd.Parameters.Add("@isStellvertreterAktiviert", SqlDbType.Bit).Value = If(entryType.IsStellvertreterAktiviert, 1, 0)
            srvCmd.Parameters.Add("@istVerfuegbar", SqlDbType.Bit).Value = If(entryType.istVerfuegbar, 1, 0)
            srvCmd.Parameters.Add("@deputyActivation", SqlDbType.Int).Value = deputyActivation

            ' Only the ChangeID of DefaultStatus is stored, which means DefaultStatus must not be
            ' Nothing.
            srvCmd.Parameters.Add("@defaultStatus", SqlDbType.VarChar).Value = entryType.DefaultStatus.ChangeID

            ' SollZeit is a nullable duration converted to whole minutes. For example, 7.5 hours
            ' becomes 450; with no value the parameter is DBNull.
            srvCmd.Parameters.Add("@sollZeit", SqlDbType.Int).Value = If(entryType.SollZeit.HasValue, Convert.ToInt32(entryType.SollZeit.Value.TotalMinutes), limitValue)
            srvCmd.Parameters.Add("@isCommentVisible", SqlDbType.Bit).Value = entryType.IsCommentVisible
            srvCmd.Parameters.Add("@limitValue", SqlDbType.Decimal).Value = entryType.LimitValue
            srvCmd.Parameters.Add("@limitType", SqlDbType.Int).Value = entryType.LimitType
            srvCmd.Parameters.Add("@notificationType", SqlDbType.Int).Value = entryType.NotificationType
            ' The nullable rates are sent as DBNull when they have no value, so the column
            ' receives NULL rather than 0.
            If entryType.workdayRate.HasValue Then
                srvCmd.Parameters.Add("@workdayRate", SqlDbType.Decimal).Value = entryType.workdayRate
            Else
                srvCmd.Parameters.Add("@workdayRate", SqlDbType.Decimal).Value = DBNull.Value
            End If
            If entryType.noWorkdayRate.HasValue Then
                srvCmd.Parameters.Add("@noWorkdayRate", SqlDbType.Decimal).Value = entryType.noWorkdayRate
            Else
                srvCmd.Parameters.Add("@noWorkdayRate", SqlDbType.Decimal).Value = DBNull.Value
            End If
            srvCmd.CommandType = CommandType.StoredProcedure
            ' ExecuteScalar yields the first column of the first result row. When the procedure
            ' returns no row, the result is Nothing and the method reports -1.
            Dim result As Object = srvCmd.ExecuteScalar()
            ' The calendar entry cache is cleared before returning, so the next lookup reloads the
            ' types including the one just written.
            Me._calEntryCache.Clear()
            If (result Is Nothing) Then Return -1
            Return CType(result, Integer)
        Catch e As Exception
            ' An exception is only logged. After the connection closes, the cache is cleared again
            ' and -1 is returned, the same value as for an empty result.
            Utils.Data.BL.AppLogManager.Error(e)
        Finally
            srvConn.Close()
        End Try
        'Cache leeren
        Me._calEntryCache.Clear()
        Return -1
    End Function

    ''' <summary>
    ''' Stores the user's appVisible flag as 0 or 1 with a direct UPDATE, where placeholder {0} is
    ''' the user ID and {1} the flag. Returns True when the statement ran and False when it threw;
    ''' an unsupported engine throws before the Try.
    ''' </summary>
    Public Function SetUserAppVisible(usr As UserManagement.User, appVisible As Boolean) As Boolean
        Dim sql As String = String.Empty
        Dim appVis As Integer = 0
        If appVisible = True Then appVis = 1
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Oracle
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                sql = "UPDATE [User] SET appVisible='{1}' WHERE userID ='{0}'"
                sql = String.Format(sql, usr.ID, appVis)
            Case Else
                Throw New NotImplementedException
        End Select
        Try
            _connection.ThreadSafeQueryCommand(sql, True)
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves a user through StoredProceduresManager.SetUser and returns the ID it reports, or 0
    ''' when the call throws.
    ''' </summary>
    Public Function SetUser(usr As Utils.AbsenceUser, password As String) As ULong
        ' localTrace gains one letter per stage ("a", then "b" before the call, "c" after it), so
        ' a logged failure showing "ab" tells that the stored procedure call itself threw.
        Dim localTrace As String = "a"
        Dim id As ULong = 0UL
        Dim deptUid As ULong = 0UL
        Dim sql As String = String.Empty
        Dim dtr As DataTableReader = Nothing
        Dim cr As New Cryptor
        ' The password is trimmed, and only a non-empty password is encrypted with Cryptor; a
        ' blank password reaches the procedure as an empty string. Trim requires that password is
        ' not Nothing.
        Dim pw As String = password.Trim
        If pw <> String.Empty Then
            pw = cr.Encrypt(pw)
        End If
        Dim appVis As Boolean = usr.AppVisible
        ' Without a default deputy, 0 is passed as the deputy ID.
        If Not usr.DefaultDeputy Is Nothing Then
            deptUid = usr.DefaultDeputy.ID
        End If
        Dim userDefinedApproval = usr.UserDefinedApproval
        Dim subReq = usr.SubstitutionRequired
        Dim istUrlaubsTeilAbzugAktiv As Boolean = usr.IstUrlaubsTeilAbzugAktiv

        Try
            localTrace &= "b"
            id = Utils.Data.BL.StoredProceduresManager.SetUser(usr, pw, usr.AppVisible, deptUid, usr.UserDefinedApproval, usr.SubstitutionRequired, istUrlaubsTeilAbzugAktiv)
            localTrace &= "c"
        Catch e As Exception
            Dim msg As String = String.Format("AbsenceManager().SetUser(); {0}(Id:{1}); error, " &
                "trace={2}", usr.UserFullName, usr.ID, localTrace)
            AppLogManager.Error(e, msg)
            If Not dtr Is Nothing Then dtr.Close()
        Finally
        End Try
        Return id
    End Function

    ''' <summary>
    ''' Saves one attribute value for a user by attribute ID. Single quotes in the value are doubled
    ''' in both paths, so O'Brien is stored through the literal O''Brien.
    ''' </summary>
    Public Function SetUserAttribute(userId As ULong, attribute As UserManagement.UserAttribute) As Boolean
        ' With the data cache switched on, saving goes through UserAttributeManagerStatic before
        ' the Nothing and ID checks below, so in that mode attribute must not be Nothing.
        If Utils.Data.BL.GlobalParameterManager.DataCacheOnOff Then
            Return Utils.Data.BL.UserAttributeManagerStatic.Save(userId, attribute.ID, attribute.Value.Replace("'", "''"))
        End If
        If attribute Is Nothing Then Return False
        ' userId is unsigned, so this rejects an ID of 0 as well as a non-positive attribute ID.
        If userId <= 0 Or attribute.ID <= 0 Then Return False
        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Oracle
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                ' The template receives the language as {0}, the user ID as {1}, the attribute ID
                ' as {2} and the quote-doubled value as {3}.
                sql = String.Format(My.Resources.Resources.MSSQL_SetUserAttribute,
                                    _language, userId, attribute.ID, attribute.Value.Replace("'", "''"))
            Case Else
                Throw New NotImplementedException
        End Select
        Try
            _connection.ChangeCommand(sql)
            Return True
        Catch ex As Exception
            Dim msg As String = String.Format(My.Resources.Resources.ERR_UserAttributeSave, attribute.Name, userId)
            AppLogManager.Error(ex, msg)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A missing user yields False; otherwise the ID overload does the work.
    ''' </summary>
    Public Function SetUserAttribute(usr As UserManagement.User, attribute As UserManagement.UserAttribute) As Boolean
        If usr Is Nothing Then Return False
        Return SetUserAttribute(usr.ID, attribute)
    End Function

    ''' <summary>
    ''' Saves an attribute value by attribute name instead of ID. A name that is empty or only
    ''' whitespace yields False; a name of Nothing would throw on Trim.
    ''' </summary>
    Public Function SetUserAttributeByName(userId As ULong, attributeName As String, value As String) As Boolean
        If attributeName.Trim = String.Empty Then
            Return False
        End If
        ' In cache mode the save is delegated to UserAttributeManagerStatic by name, and its
        ' result is returned directly.
        If Utils.Data.BL.GlobalParameterManager.DataCacheOnOff Then
            Dim sql As String = String.Format(My.Resources.Resources.MSSQL_SetUserAttributeByName, userId, attributeName, value.Replace("'", "''"))
            Return Utils.Data.BL.UserAttributeManagerStatic.Save(userId, attributeName, value.Replace("'", "''"))
        End If
        Dim sql2 As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Oracle
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                ' Unlike the ID overload, the attribute name is also embedded as text, so its
                ' quotes are doubled too. The arguments are user ID {0}, name {1} and value {2}.
                sql2 = String.Format(My.Resources.Resources.MSSQL_SetUserAttributeByName,
                                     userId, Replace(attributeName, "'", "''"), value.Replace("'", "''"))
            Case Else
                Throw New NotImplementedException
        End Select
        Try
            _connection.ChangeCommand(sql2)
            Return True
        Catch ex As Exception
            Dim msg As String = String.Format(My.Resources.Resources.ERR_UserAttributeSave, attributeName, userId)
            AppLogManager.Error(ex, msg)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A missing user yields False; otherwise the ID overload does the work.
    ''' </summary>
    Public Function SetUserAttributeByName(usr As UserManagement.User, attributeName As String, value As String) As Boolean
        If usr Is Nothing Then Return False
        Return SetUserAttributeByName(usr.ID, attributeName, value)
    End Function

    ''' <summary>
    ''' Assigns a user to an organisational unit and keeps a separate ONLY_PRIORITY row carrying the
    ''' user's priority in that unit. Finally, the user's assignment to the company unit is removed
    ''' when their current unit lies above FIRMA_ABT_ID. Returns whether the membership write and
    ''' that removal succeeded; errors in the priority step are not caught and reach the caller.
    ''' </summary>
    Public Function SetUserOrganisationalUnit(usr As UserManagement.User, orgUnit As UserManagement.OrganisationalUnit) As Boolean
        Dim scs As Boolean = False
        Dim sql As String = String.Empty
        Dim unitUserType As String = "NORMAL"
        Dim dtr As DataTableReader
        Dim gefunden As Boolean = False
        Dim alteprioritaet As Integer

        'einfügen
        If usr.UserType = UserManagement.UnitUserType.[alias] Then
            unitUserType = "ALIAS"
        ElseIf usr.UserType = UserManagement.UnitUserType.control Then
            unitUserType = "CONTROL"
        End If
        ' Users of type only_priority get no membership row here and count as success, so only the
        ' priority row below is written for them.
        If usr.UserType <> UserManagement.UnitUserType.only_priority Then
            Select Case _connection.Engine
                Case DataManagement.DbEngine.Oracle
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.SQLServer
                    sql = String.Format(My.Resources.Resources.MSSQL_SetUserOrganisationalUnit,
                                        usr.ID, orgUnit.ID, usr.OrgUnitLevel, unitUserType, usr.Priority)
                Case Else
                    Throw New NotImplementedException
            End Select
            Try
                _connection.ChangeCommand(sql)
                scs = True
            Catch ex As Exception
                Dim msg As String = String.Format(My.Resources.Resources.ERR_SettingUserOrganisationUnit,
                                                  usr.FirstName, usr.SurName, orgUnit.Name)
                AppLogManager.Error(ex, msg)
            End Try
        Else
            scs = True
        End If

        'prioritaet in Abteilung einfügen
        If scs AndAlso usr.Priority > 0 Then
            sql = "SELECT * FROM OrganisationalUnit_has_User WHERE organisationalUnitID = '" & orgUnit.ID & "' AND userID = '" & usr.ID & "' AND unitUserTypeID = 'ONLY_PRIORITY'"
            dtr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
            ' If several ONLY_PRIORITY rows match, the priority of the last one read is compared.
            While dtr.Read
                alteprioritaet = DataManagement.SafeReaders.GetValueAsIntegerOrDefault(dtr, "priority", 0)
                gefunden = True
            End While
            If gefunden Then
                If alteprioritaet <> usr.Priority Then
                    sql = "UPDATE OrganisationalUnit_has_User SET priority ='" & usr.Priority & "' " &
                          "WHERE organisationalUnitID = '" & orgUnit.ID & "' AND userID = '" & usr.ID & "' AND unitUserTypeID = 'ONLY_PRIORITY'"
                    _connection.ChangeCommand(sql)
                End If
            Else
                sql = "INSERT INTO OrganisationalUnit_has_User (organisationalUnitID, userID, unitUserLevelID, unitUserTypeID, priority) " &
                      "VALUES (" & orgUnit.ID & ", " & usr.ID & ", 0, 'ONLY_PRIORITY', " & usr.Priority & ")"
                _connection.ChangeCommand(sql)
            End If
        End If

        'Wenn Benutzer aktuell nicht der Firma zugewiesen ist, dann die Zuweisung des Benutzers zur Firmenabteilung aufheben
        If usr.ID > 0 Then
            If usr.OrgUnit.ID > BaseDB.FIRMA_ABT_ID Then
                If BenutzerAbteilungDB.HatAuchZuweisungZuFirma(usr.ID, _connection.ConnectionString) Then
                    If BenutzerAbteilungDB.ZuweisungDesBenutzersZuFirmenabteilungEntfernen(usr.ID, _connection.ConnectionString) Then
                        ' scs bleibt wie oben ermittelt
                    Else
                        ' Failing to remove the company assignment turns the overall result False,
                        ' even when the membership write succeeded.
                        scs = False
                    End If
                End If
            End If
        End If

        Return scs
    End Function

    ''' <summary>
    ''' Replaces all work days of a user: existing rows are deleted first, then each WorkDay is
    ''' written through StoredProceduresManager.SetUserWorkDay.
    ''' </summary>
    Public Function SetUserWorkDays(usr As Utils.AbsenceUser) As Boolean
        Dim sql As String = String.Empty
        Try
            ' If the delete fails, nothing has changed and False is returned. With an empty
            ' WorkDays collection, the user ends up with no work days and the result is True.
            Utils.Data.BL.StoredProceduresManager.DeleteUserWorkDays(usr.ID)
        Catch ex As Exception
            Dim msg As String = My.Resources.Resources.ERR_SettingWorkDays
            AppLogManager.Error(ex, msg)
            Return False
        End Try
        Try
            ' The engine check runs once per work day, so an unsupported engine throws on the
            ' first day, after the old days were already deleted.
            For Each w As Utils.WorkDay In usr.WorkDays
                Select Case _connection.Engine
                    Case DataManagement.DbEngine.Oracle
                        Throw New NotImplementedException
                    Case DataManagement.DbEngine.SQLServer
                        sql = String.Format(My.Resources.Resources.MSSQL_SetUserWorkDay,
                                      usr.ID, String.Format("{0:d}", w.WeekDay), w.WorkTime)
                    Case Else
                        Throw New NotImplementedException
                End Select
                Try
                    Utils.Data.BL.StoredProceduresManager.SetUserWorkDay(usr.ID, w)
                Catch ex As Exception
                    Dim msg As String = My.Resources.Resources.ERR_SettingWorkDays
                    AppLogManager.Error(ex, msg)
                    ' A failure on one day returns False at once; days written before it stay
                    ' stored and later ones are skipped.
                    Return False
                End Try
            Next
        Finally

        End Try
        Return True
    End Function

    ''' <summary>Erzeugt eine Abteilung und gibt die neu ID zurück.</summary>
    ''' <param name="orgUnit">Abteilung, die in die DB geschrieben werden soll.</param>
    ''' <returns>ID des neuen Datensatzes</returns>
    Public Function SetOrganisationalUnit(orgUnit As Utils.AbsenceOrganisationalUnit) As Integer
        ' Writes an organisational unit through an SQL template whose result rows carry
        ' organisationalUnitID, and returns that ID, or 0 when no row came back or the query
        ' failed.
        Dim id As Integer
        Dim sql As String = String.Empty
        Dim dtr As DataTableReader = Nothing

        Dim parentOrgUnitId As Integer = 0
        'Id von VorgängerAbteilung auslesen
        If Not orgUnit.Parent Is Nothing Then
            parentOrgUnitId = orgUnit.Parent.ID
        Else
            parentOrgUnitId = GetParentOrganisationalUnitID(orgUnit.ID)
        End If
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Oracle
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                ' The name's quotes are doubled for the SQL literal. The colours are passed as
                ' ARGB integers in text form, so opaque white becomes "-1".
                sql = String.Format(My.Resources.Resources.MSSQL_SetOrganisationalUnit,
                                    orgUnit.ID, Replace(orgUnit.Name, "'", "''"), orgUnit.ForeColor.ToArgb.ToString,
                                    orgUnit.BackColor.ToArgb.ToString,
                                    orgUnit.ExchangeCalendar, orgUnit.MinPresentPersons,
                                    orgUnit.MaxAbsentPersons, parentOrgUnitId)
            Case Else
                Throw New NotImplementedException
        End Select
        Try
            dtr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
            ' If several rows are returned, the ID of the last one is kept.
            While dtr.Read
                id = DataManagement.SafeReaders.GetValueAsIntegerOrError(dtr, "organisationalUnitID")
            End While
            dtr.Close()
        Catch ex As Exception
            If Not dtr Is Nothing Then dtr.Close()
            Dim msg As String = String.Format(My.Resources.Resources.ERR_SettingOrganisationalUnit, orgUnit.Name)
            AppLogManager.Error(ex, msg)
        End Try
        ' The authorised units are reloaded whether or not the write succeeded, so the in-memory
        ' list matches the database either way.
        LoadAuthOrgUnits()
        Return id
    End Function

    ''' <summary>Setzt die WorkDays einer Abteilung</summary>
    ''' <param name="orgUnit">Organisationaleinheit (Utils.AbsenceOrganisationalUnit) mit zu schreibenden eigenen WorkDays</param>
    ''' <returns>True bei Erfolg</returns>
    Public Function SetOrgUnitWorkDays(orgUnit As Utils.AbsenceOrganisationalUnit) As Boolean
        ' Replaces the work days of an organisational unit in the same delete-then-insert order as
        ' SetUserWorkDays, but both steps run as SQL templates through ThreadSafeQueryCommand.
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DataManagement.DbEngine.Oracle
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                sql = String.Format(My.Resources.Resources.MSSQL_DeleteOrganisationalUnitWorkDays, orgUnit.ID)
            Case Else
                Throw New NotImplementedException
        End Select
        Try
            ' If deleting the old days fails, nothing was changed and False is returned.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg As String = My.Resources.Resources.ERR_SettingWorkDays
            AppLogManager.Error(ex, msg)
            Return False
        End Try
        Try
            ' An empty WorkDays collection leaves the unit without work days and returns True.
            For Each w As Utils.WorkDay In orgUnit.WorkDays
                Select Case _connection.Engine
                    Case DataManagement.DbEngine.Oracle
                        Throw New NotImplementedException
                    Case DataManagement.DbEngine.SQLServer
                        ' The template takes the unit ID as {0}, the week day formatted with "d"
                        ' as {1} (for an enum this is its numeric value) and the work time as {2}.
                        sql = String.Format(My.Resources.Resources.MSSQL_SetOrganisationalUnitWorkDay, orgUnit.ID,
                                      String.Format("{0:d}", w.WeekDay), w.WorkTime)
                    Case Else
                        Throw New NotImplementedException
                End Select
                Try
                    _connection.ThreadSafeQueryCommand(sql, True)
                Catch ex As Exception
                    Dim msg As String = My.Resources.Resources.ERR_SettingWorkDays
                    AppLogManager.Error(ex, msg)
                    ' A failing day returns False immediately; days inserted before it remain in
                    ' the table.
                    Return False
                End Try
            Next
        Finally
        End Try
        Return True
    End Function

#End Region

End Class
