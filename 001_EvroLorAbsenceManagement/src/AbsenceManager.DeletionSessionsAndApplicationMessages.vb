' Deletes skill categories, skills and a user's future vacation limit, keeps a per-user REST
' session table, and builds the notification messages for absence applications, approvals and
' disapprovals. Each database method picks its SQL by the connection's engine, and only MSSQL has
' a statement; every other engine throws NotImplementedException. The message builders share one
' flow: load a subject and body template by key, fill placeholders with the entry type, applicant
' and formatted dates, then append the text from GetEntryDetailsText. The two application builders
' also append a skill-presence warning when the attendance module is licensed, and that warning
' switches the message to a prompt context.
Imports System.Collections.Generic
Imports System.Text
Imports EvroLor.DataManagement
Imports EvroLor.DataManagement.SmallTools
Imports EvroLor.UserManagement
Imports EvroLor.Utils

Partial Public Class AbsenceManager

#Region "Iterator Class"
#End Region

#Region "Insert Functions"

#End Region

#Region "delete Functions"

    ''' <summary>
    ''' Returns True when the delete command ran without throwing, and False after logging any
    ''' exception, which is not rethrown. The engine switch sits outside the Try, so an unsupported
    ''' engine raises NotImplementedException to the caller instead of returning False. The result
    ''' only says whether the command ran, not whether a row with sc.ID existed.
    ''' </summary>
    Public Function DeleteSkillCategory(sc As Utils.SkillCategory) As Boolean
        Dim sql As String = String.Empty

        Dim oReader As System.Data.DataTableReader = Nothing
        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()

            Case DbEngine.MSSQL
                ' The MSSQL_DeleteSkillCategory resource is a format string whose {0} takes the
                ' category ID.
                sql = String.Format(My.Resources.MSSQL_DeleteSkillCategory, sc.ID)

            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            ' The reader is created and closed at once because only the execution matters; no rows
            ' are read.
            oReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
            oReader.Close()
        Catch ex As Exception
            ' The reader exists here only if the failure came after CreateDataReader returned, so
            ' it is closed before the method logs the error and returns False.
            If oReader IsNot Nothing Then oReader.Close()
            Utils.Data.BL.AppLogManager.Error(ex)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same flow and error handling as DeleteSkillCategory: an unsupported engine throws to the
    ''' caller, a failing command is logged and gives False, and True means only that the command
    ''' ran.
    ''' </summary>
    Public Function DeleteSkill(sc As Utils.Skill) As Boolean
        Dim sql As String = String.Empty

        Dim oReader As System.Data.DataTableReader = Nothing
        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()

            Case DbEngine.MSSQL
                ' {0} in the MSSQL_DeleteSkill resource takes the skill ID.
                sql = String.Format(My.Resources.MSSQL_DeleteSkill, sc.ID)

            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            oReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
            oReader.Close()
        Catch ex As Exception
            If oReader IsNot Nothing Then oReader.Close()
            Utils.Data.BL.AppLogManager.Error(ex)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Removes one user's vacation limit for a year after the current one, flags the next year's
    ''' carried-over leave as modified when that year has data, and stores an expiry date in the
    ''' user settings. Returns False, without touching the database, for userID 0, a year outside
    ''' 1901 to 2199, or the current or an earlier year; it also returns False after logging any
    ''' exception inside the Try.
    ''' </summary>
    Public Function DeleteVacationYear(userID As ULong, year As Integer) As Boolean
        Dim sql As String = String.Empty

        If userID = 0 OrElse year <= 1900 OrElse year >= 2200 Then
            Return False
        End If

        ' Only future years pass. With current year N, year N returns False and year N+1 goes on,
        ' so together with the range check above the accepted years are N+1 through 2199.
        If year <= Date.Now.Year Then Return False

        Dim futureExpiryDate As String = ""
        ' The guard above makes this condition always true here. The expiry is read before the
        ' delete, so it still reflects the limit that is about to be removed.
        If year > Date.Now.Year Then
            Dim expiry As Date? = GetLeaveExpirationV3(userID, year)
            If expiry.HasValue Then
                ' The "s" format gives a sortable yyyy-MM-ddTHH:mm:ss timestamp, which is the form
                ' written to the user setting below.
                futureExpiryDate = expiry.Value.ToString("s")
            Else
                ' With no expiry found, a fixed start-of-2200 value is used, the same year as the
                ' upper bound checked at the top.
                futureExpiryDate = New Date(2200, 1, 1).ToString("s")
            End If
        End If


        Try

            ' The switch is inside the Try here, unlike in the skill deletions, so an unsupported
            ' engine is logged and yields False instead of propagating.
            Select Case _connection.Engine
                Case DbEngine.MYSQL
                    Throw New NotImplementedException()

                Case DbEngine.MSSQL
                    ' sql starts empty, so the &= only sets it; {0} takes the user ID and {1} the
                    ' year.
                    sql &= String.Format(My.Resources.MSSQL_DeleteVacationLimit, userID, year)
                Case Else
                    Throw New NotImplementedException()
            End Select
            If Not String.IsNullOrEmpty(sql) Then
                _connection.ThreadSafeQueryCommand(sql, True)
            End If

            ' Carried-over leave of year + 1 depends on the year just deleted, so it is flagged as
            ' modified, but only when that year has data. A failure here still returns False, even
            ' though the delete has already run.
            If YearHasData(New User() With {.ID = userID}, year + 1) Then
                SetCarriedLeaveFromPrevYearAsModified(userID, year + 1, True)
            End If

        Catch ex As Exception
            Utils.Data.BL.AppLogManager.Error(ex)
            Return False
        End Try

        ' Written after the Try, so any failure above skips it. An exception thrown by
        ' SetUserSettings itself is not caught in this method.
        If year > Date.Now.Year Then
            SetUserSettings(userID, "SUITE_FUTURE_VACATION_EXPIRY_DATE", futureExpiryDate)
        End If

        Return True

    End Function
#End Region


    ''' <summary>
    ''' Reads every session row of the user, deletes each row whose timeout has passed, and returns
    ''' the sessionID of a row still valid. When several rows are valid, the last one read wins.
    ''' Returns an empty string when no row is valid or after a logged error; the engine switch is
    ''' outside the Try, so an unsupported engine throws.
    ''' </summary>
    <Obsolete("used In unused um4 service")>
    Public Function GetExistingSession(userID As ULong) As String
        ' Assigning to the function name sets the default result, so the empty string is returned
        ' unless a live session is found.
        GetExistingSession = String.Empty

        Dim commandText As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()

            Case DbEngine.MSSQL
                ' The numeric user ID is written into the SQL as a quoted string literal.
                commandText = String.Format("Select [sessionID], [timeout] FROM RESTSession WHERE uid = '{0}'", userID)

            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            Dim reader As System.Data.DataTableReader = _connection.ThreadSafeQueryCommand(commandText, True).CreateDataReader
            While reader.Read
                ' A missing timeout becomes DateTime.MinValue, so such a row counts as expired and
                ' is deleted as well.
                If If(SafeReaders.GetValueAsDateTime(reader, "timeout"), DateTime.MinValue) < DateTime.Now Then
                    ' The ID comes back from the same reader, and its quotes are doubled so it
                    ' stays inside the SQL string literal.
                    commandText = String.Format("DELETE FROM RESTSession WHERE sessionID = '{0}'", EscapeSingleQuotes(SafeReaders.GetValueAsString(reader, "sessionID")))
                    _connection.ThreadSafeQueryCommand(commandText, True)
                Else
                    GetExistingSession = SafeReaders.GetValueAsString(reader, "sessionID")
                End If
            End While
        Catch ex As Exception
            Utils.Data.BL.AppLogManager.Error(ex)
        End Try
    End Function

    ''' <summary>
    ''' Stores a session whose timeout is now plus timeOutMinutes, in "s" format, for the user. For
    ''' example, 30 minutes at 10:00 gives 10:30, and GetExistingSession deletes the row once that
    ''' time has passed. A zero or negative value gives a timeout already due. Returns True when
    ''' ChangeCommand completes, otherwise logs the error and returns False.
    ''' </summary>
    <Obsolete("used in unused um4 service")>
    Public Function SaveSession(sessionID As String, userID As ULong, timeOutMinutes As Integer) As Boolean
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()

            Case DbEngine.MSSQL
                ' {0} is the escaped session ID, {1} the user ID and {2} the computed timeout.
                sql = String.Format(My.Resources.MSSQL_SetRESTSession, EscapeSingleQuotes(sessionID), userID, DateTime.Now.AddMinutes(timeOutMinutes).ToString("s"))
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ChangeCommand(sql)
            Return True
        Catch ex As Exception
            Utils.Data.BL.AppLogManager.Error(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for Nothing. Otherwise it doubles each single quote so the text can sit
    ''' inside an SQL string literal, for example a'b becomes a''b.
    ''' </summary>
    Private Shared Function EscapeSingleQuotes(spParameter As String) As String
        If spParameter Is Nothing Then Return Nothing

        Return spParameter.Replace("'", "''")

    End Function

    ''' <summary>
    ''' Builds the message for an entry that is both an application and a cancellation. Placeholders
    ''' are filled twice: entryType, startDate and endDate come from calEntry, and firstEntryType,
    ''' firstStart and firstEnd come from firstEntry, whose ID is also stored on the message. The
    ''' skill check below uses calEntry only.
    ''' </summary>
    Private Function BuildMessageForApplicationAndCacelation(sender As User, recipient As User, calEntry As CalendarEntry, firstEntry As CalendarEntry, warnExceeds As Boolean, showActionLinks As Boolean) As UserMessage
        Dim msgAppCancel As New UserMessage

        msgAppCancel.FromUser = sender
        msgAppCancel.ToUser = recipient
        msgAppCancel.CalEntry = calEntry
        msgAppCancel.ShowActionLinks = showActionLinks

        msgAppCancel.firstEntryId = firstEntry.ID

        msgAppCancel.Subject = GetTextTemplate("SUBJ_APPLIED_AND_CANCELED", "")

        ' Each SetTemplateParameter call returns a new string, so the result has to be reassigned
        ' for the replacement to take effect.
        msgAppCancel.Subject = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Subject, "entryType", calEntry.Type.AbsName)
        msgAppCancel.Subject = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Subject, "applicant", calEntry.User.UserFullName)

        msgAppCancel.Body = GetTextTemplate("MSG__APPLIED_AND_CANCELED", "")

        msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "entryType", calEntry.Type.AbsName)
        ' Dates follow one rule: types whose CalClass does not contain "OVERTIME" show the date
        ' only, and overtime types use the full ToString, which includes the time. Part-day
        ' entries, whose EntryDayTime.ID is not "ALL_DAY", get the day-time name appended, so a
        ' half-day shows its short date, a space, then that name.
        If calEntry.Type.CalClass.Contains("OVERTIME") = False Then
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "startDate", calEntry.EntryStart.ToString())
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "endDate", calEntry.EntryEnd.ToString())
            Else
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "startDate", calEntry.EntryStart.ToString() & " " & calEntry.EntryDayTime.Name)
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "endDate", calEntry.EntryEnd.ToString() & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Same formatting rule, applied to firstEntry on its own, so the two entries can be shown
        ' in different formats in the same body.
        msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstEntryType", firstEntry.Type.AbsName)

        If firstEntry.Type.CalClass.Contains("OVERTIME") = False Then
            If firstEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstStart", firstEntry.EntryStart.ToShortDateString())
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstEnd", firstEntry.EntryEnd.ToShortDateString())
            Else
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstStart", firstEntry.EntryStart.ToShortDateString() & " " & firstEntry.EntryDayTime.Name)
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstEnd", firstEntry.EntryEnd.ToShortDateString() & " " & firstEntry.EntryDayTime.Name)
            End If
        Else
            If firstEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstStart", firstEntry.EntryStart.ToString())
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstEnd", firstEntry.EntryEnd.ToString())
            Else
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstStart", firstEntry.EntryStart.ToString() & " " & firstEntry.EntryDayTime.Name)
                msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "firstEnd", firstEntry.EntryEnd.ToString() & " " & firstEntry.EntryDayTime.Name)
            End If
        End If

        ' Only this template gets a newLine placeholder, which becomes two line breaks so the
        ' template text can contain paragraph breaks.
        msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "newLine", vbNewLine & vbNewLine)
        msgAppCancel.Body = Utils.MailFunctions.SetTemplateParameter(msgAppCancel.Body, "applicant", calEntry.User.UserFullName)
        msgAppCancel.Body &= vbNewLine & vbNewLine
        ' The entry details always come after the filled template text, separated by a blank line.
        msgAppCancel.Body &= GetEntryDetailsText(calEntry)

        If warnExceeds Then
            ' The vacation-limit warning is fixed resource text, appended only when the caller
            ' passes warnExceeds.
            msgAppCancel.Body &= vbNewLine & vbNewLine & My.Resources.MSG_EntryExceedsVacationLimit
        End If

        ' The skill-presence check runs only when the AttendanceManagement module is active in the
        ' current licence, and only for absence types.
        If Utils.Licence.LicensManager.ActiveLicense.IsModulAktiviert(Utils.Licence.ModulList.AttendanceManagement) Then
            Dim listAbsenceUser As New List(Of AbsenceUser)
            ' CreateDateRangeUserAssociations takes a list, so the applicant is wrapped in a
            ' one-item list to map the entry's date range for that user.
            listAbsenceUser.Add(calEntry.User)
            Dim userAssociations As UserEntriesTimespans = CreateDateRangeUserAssociations(listAbsenceUser, calEntry)

            If calEntry.Type.IsAbsence Then
                Dim missingSkillPresence As New List(Of Skill)

                ' TestSkillAttendanceOnDates fills missingSkillPresence, and any warning level
                ' other than None adds the notice. The notice is appended even if the list stays
                ' empty, and then its placeholder receives an empty string.
                If TestSkillAttendanceOnDates(userAssociations.AllDays, userAssociations.Associations, missingSkillPresence, False) <> EntryCreationWarningLevel.None Then

                    Dim missingList As New StringBuilder()
                    If missingSkillPresence.Count > 0 Then
                        For Each missingSkill As Skill In missingSkillPresence
                            missingList.Append("(")
                            ' A skill whose category ID is 0 is listed by name alone, and any
                            ' other skill as category, dash, name. Each item is wrapped in
                            ' parentheses with no separator between items, so two skills give
                            ' (A)(Cat - B).
                            If missingSkill.Category.ID = 0 Then
                                missingList.Append(missingSkill.Name)
                            Else
                                missingList.Append(missingSkill.Category.Name & " - " & missingSkill.Name)
                            End If
                            missingList.Append(")")
                        Next
                    End If

                    msgAppCancel.Body &= vbNewLine & vbNewLine & String.Format(My.Resources.MSG_Insufficient_Skill_Presence_Short, missingList.ToString())
                    ' Switching the context to MessageContextPrompt is the only change to the
                    ' message's type; every other builder leaves the default.
                    msgAppCancel.MsgContext = MessageContext.MessageContextPrompt
                End If
            End If
        End If

        Return msgAppCancel
    End Function

    ''' <summary>
    ''' Builds the plain application message with the same steps as the combined builder, minus the
    ''' first-entry placeholders and the newLine replacement. The skill-presence warning and the
    ''' prompt context are added under the same licence and absence-type conditions.
    ''' </summary>
    Private Function BuildMessageForApplication(sender As User, recipient As User, calEntry As CalendarEntry, warnExceeds As Boolean, showActionLinks As Boolean) As UserMessage
        Dim msgApply As New UserMessage

        msgApply.FromUser = sender
        msgApply.ToUser = recipient
        msgApply.CalEntry = calEntry
        msgApply.ShowActionLinks = showActionLinks
        ' Subject and body use the SUBJ_APPLIED and MSG_APPLIED templates, each filled with entry
        ' type and applicant.
        msgApply.Subject = GetTextTemplate("SUBJ_APPLIED", "")
        msgApply.Subject = Utils.MailFunctions.SetTemplateParameter(msgApply.Subject, "entryType", calEntry.Type.AbsName)
        msgApply.Subject = Utils.MailFunctions.SetTemplateParameter(msgApply.Subject, "applicant", calEntry.User.UserFullName)

        msgApply.Body = GetTextTemplate("MSG_APPLIED", "")
        msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "entryType", calEntry.Type.AbsName)
        ' Same date format rule as the other builders: date only unless the type is overtime, plus
        ' the day-time name for part-day entries.
        If calEntry.Type.CalClass.Contains("OVERTIME") = False Then
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "startDate", calEntry.EntryStart.ToString())
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "endDate", calEntry.EntryEnd.ToString())
            Else
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "startDate", calEntry.EntryStart.ToString() & " " & calEntry.EntryDayTime.Name)
                msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "endDate", calEntry.EntryEnd.ToString() & " " & calEntry.EntryDayTime.Name)
            End If
        End If
        msgApply.Body = Utils.MailFunctions.SetTemplateParameter(msgApply.Body, "applicant", calEntry.User.UserFullName)
        msgApply.Body &= vbNewLine & vbNewLine
        msgApply.Body &= GetEntryDetailsText(calEntry)
        If warnExceeds Then
            msgApply.Body &= vbNewLine & vbNewLine & My.Resources.MSG_EntryExceedsVacationLimit
        End If
        If Utils.Licence.LicensManager.ActiveLicense.IsModulAktiviert(Utils.Licence.ModulList.AttendanceManagement) Then
            Dim listAbsenceUser As New List(Of AbsenceUser)
            listAbsenceUser.Add(calEntry.User)
            Dim userAssociations As UserEntriesTimespans = CreateDateRangeUserAssociations(listAbsenceUser, calEntry)

            If calEntry.Type.IsAbsence Then
                Dim missingSkillPresence As New List(Of Skill)

                ' Any warning level other than None appends the missing-skills notice, even if no
                ' skills were collected.
                If TestSkillAttendanceOnDates(userAssociations.AllDays, userAssociations.Associations, missingSkillPresence, False) <> EntryCreationWarningLevel.None Then

                    Dim missingList As New StringBuilder()
                    If missingSkillPresence.Count > 0 Then
                        For Each missingSkill As Skill In missingSkillPresence
                            missingList.Append("(")
                            If missingSkill.Category.ID = 0 Then
                                missingList.Append(missingSkill.Name)
                            Else
                                missingList.Append(missingSkill.Category.Name & " - " & missingSkill.Name)
                            End If
                            missingList.Append(")")
                        Next
                    End If

                    msgApply.Body &= vbNewLine & vbNewLine & String.Format(My.Resources.MSG_Insufficient_Skill_Presence_Short, missingList.ToString())
                    msgApply.MsgContext = MessageContext.MessageContextPrompt
                End If
            End If
        End If
        Return msgApply
    End Function

    ''' <summary>
    ''' Builds the approval message. An altStatus of "CANCELAPPLICATION" selects the
    ''' Stornierung_Abgelehnt template pair, and any other value, including Nothing, selects the
    ''' APPROVED pair. Unlike the application builders it runs no skill check and never changes the
    ''' message context, but it does fill an approver placeholder.
    ''' </summary>
    Private Function BuildMessageForApproval(sender As User, recipient As User, calEntry As CalendarEntry, warnExceeds As Boolean, showActionLinks As Boolean, altStatus As String) As UserMessage
        Dim msgApproved As New UserMessage

        msgApproved.FromUser = sender
        msgApproved.ToUser = recipient
        msgApproved.CalEntry = calEntry
        msgApproved.ShowActionLinks = showActionLinks

        ' The comparison is exact and case-sensitive, so only this literal switches templates.
        If altStatus = "CANCELAPPLICATION" Then
            msgApproved.Subject = GetTextTemplate("SUBJ_Stornierung_Abgelehnt", "")
            msgApproved.Body = GetTextTemplate("MSG_Stornierung_Abgelehnt", "")
        Else
            msgApproved.Subject = GetTextTemplate("SUBJ_APPROVED", "")
            msgApproved.Body = GetTextTemplate("MSG_APPROVED", "")
        End If

        msgApproved.Subject = Utils.MailFunctions.SetTemplateParameter(msgApproved.Subject, "entryType", calEntry.Type.AbsName)
        msgApproved.Subject = Utils.MailFunctions.SetTemplateParameter(msgApproved.Subject, "applicant", calEntry.User.UserFullName)


        msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "entryType", calEntry.Type.AbsName)
        ' Same date format rule as the other builders: date only unless the type is overtime, plus
        ' the day-time name for part-day entries.
        If calEntry.Type.CalClass.Contains("OVERTIME") = False Then
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "startDate", calEntry.EntryStart.ToString())
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "endDate", calEntry.EntryEnd.ToString())
            Else
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "startDate", calEntry.EntryStart.ToString() & " " & calEntry.EntryDayTime.Name)
                msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "endDate", calEntry.EntryEnd.ToString() & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "applicant", calEntry.User.UserFullName)
        ' A sender ID of 0 shows the literal "Admin" as approver; only a positive ID uses the
        ' sender's full name.
        If sender.ID > 0 Then
            msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "approver", sender.UserFullName)
        Else
            msgApproved.Body = Utils.MailFunctions.SetTemplateParameter(msgApproved.Body, "approver", "Admin")
        End If
        msgApproved.Body &= vbNewLine & vbNewLine
        msgApproved.Body &= GetEntryDetailsText(calEntry)
        ' The vacation-limit warning comes after the entry details, as in the application
        ' builders.
        If warnExceeds Then
            msgApproved.Body &= vbNewLine & vbNewLine & My.Resources.MSG_EntryExceedsVacationLimit
        End If
        Return msgApproved
    End Function

    ''' <summary>
    ''' Builds the disapproval message from the DISAPPROVED templates. It takes no warnExceeds flag
    ''' and runs no skill check. Placeholder filling, the date format rule and the "Admin" fallback
    ''' for a sender ID of 0 match the approval builder.
    ''' </summary>
    Private Function BuildMessageForDisapproval(sender As User, recipient As User, calEntry As CalendarEntry, showActionLinks As Boolean) As UserMessage
        Dim msgDisapproved As New UserMessage

        msgDisapproved.FromUser = sender
        msgDisapproved.ToUser = recipient
        msgDisapproved.CalEntry = calEntry
        msgDisapproved.ShowActionLinks = showActionLinks

        msgDisapproved.Subject = GetTextTemplate("SUBJ_DISAPPROVED", "")
        msgDisapproved.Subject = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Subject, "entryType", calEntry.Type.AbsName)
        msgDisapproved.Subject = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Subject, "applicant", calEntry.User.UserFullName)
        msgDisapproved.Body = GetTextTemplate("MSG_DISAPPROVED", "")
        msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "entryType", calEntry.Type.AbsName)
        If calEntry.Type.CalClass.Contains("OVERTIME") = False Then
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToString())
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToString())
            Else
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToString() & " " & calEntry.EntryDayTime.Name)
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToString() & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "applicant", calEntry.User.UserFullName)
        ' A sender ID of 0 falls back to the literal "Admin" as approver name.
        If sender.ID > 0 Then
            msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "approver", sender.UserFullName)
        Else
            msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "approver", "Admin")
        End If
        msgDisapproved.Body &= vbNewLine & vbNewLine
        msgDisapproved.Body &= GetEntryDetailsText(calEntry)
        Return msgDisapproved
    End Function

    ''' <summary>
    ''' Same steps as BuildMessageForDisapproval, differing only in the template keys, which are the
    ''' STORNIEREBEATRAGT subject and body pair.
    ''' </summary>
    Private Function BuildMessageForDisapprovalCancelApplication(sender As User, recipient As User, calEntry As CalendarEntry, showActionLinks As Boolean) As UserMessage
        Dim msgDisapproved As New UserMessage

        msgDisapproved.FromUser = sender
        msgDisapproved.ToUser = recipient
        msgDisapproved.CalEntry = calEntry
        msgDisapproved.ShowActionLinks = showActionLinks

        msgDisapproved.Subject = GetTextTemplate("SUBJ_DISAPPROVED_STORNIEREBEATRAGT", "")
        msgDisapproved.Subject = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Subject, "entryType", calEntry.Type.AbsName)
        msgDisapproved.Subject = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Subject, "applicant", calEntry.User.UserFullName)
        msgDisapproved.Body = GetTextTemplate("MSG_DISAPPROVED__STORNIEREBEATRAGT", "")
        msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "entryType", calEntry.Type.AbsName)
        If calEntry.Type.CalClass.Contains("OVERTIME") = False Then
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToString())
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToString())
            Else
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "startDate", calEntry.EntryStart.ToString() & " " & calEntry.EntryDayTime.Name)
                msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "endDate", calEntry.EntryEnd.ToString() & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "applicant", calEntry.User.UserFullName)
        ' As in the other decision messages, a sender ID of 0 shows "Admin" instead of a name.
        If sender.ID > 0 Then
            msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "approver", sender.UserFullName)
        Else
            msgDisapproved.Body = Utils.MailFunctions.SetTemplateParameter(msgDisapproved.Body, "approver", "Admin")
        End If
        msgDisapproved.Body &= vbNewLine & vbNewLine
        ' The entry details are appended last, and no warning follows them.
        msgDisapproved.Body &= GetEntryDetailsText(calEntry)
        Return msgDisapproved
    End Function

End Class
