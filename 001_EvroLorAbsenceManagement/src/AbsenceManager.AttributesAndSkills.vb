' Reads skills, user attributes, holiday lists, notification rules and entry changes from the
' database, and builds skill-attendance checks and per-user availability runs on top of them. Each
' reader picks its SQL from _connection.Engine, throws NotImplementedException for anything but
' MSSQL, runs the query through ThreadSafeQueryCommand and maps rows with SafeReaders.
' TestSkillAttendanceOnDate and TestSkillAttendanceOnDates rely on GetSkillDistribution and
' GetSkills, and may post action messages through InsertActionInfo. GetUserAvailability combines
' calendar entries, holidays and work days into day records and merges them into runs.
' GetRegionOfUser shares the cached _lastCalendarDateID with GetHolidays.
Imports EvroLor.DataManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports EvroLor.UserManagement
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net.Mail
Imports Zeiterfassung.DataAccess

Partial Public Class AbsenceManager

#Region "ATTRIBUTES"

#End Region


#Region "USER MANAGEMENT"

#Region "GET"

    Public Function GetUserProjects(usr As EvroLor.Utils.AbsenceUser) As EvroLor.Utils.DateListCollection
        Dim projects As EvroLor.Utils.DateListCollection = New EvroLor.Utils.DateListCollection()

        ' TrueForAll is true on an empty list, so a project with no users in UserList is included
        ' too; a project with any other user is left out.
        projects.AddRange(GetProjects(False).Where(Function(project) project.UserList.TrueForAll(Function(user) user.ID = usr.ID)))

        Return projects
    End Function

    Public Function GetAttributeList(locked As Boolean) As EvroLor.UserManagement.UserAttributeList
        Dim list As EvroLor.UserManagement.UserAttributeList = New EvroLor.UserManagement.UserAttributeList()
        Dim Sql As String = String.Empty
        ' The Boolean is passed to the resource SQL as 0 or 1, together with _language, which
        ' selects the translated attribute name.
        Dim lockedIntFlag = 0
        If locked Then
            lockedIntFlag = 1
        End If

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                Sql = String.Format(My.Resources.Resources.MSSQL_GetAttributeList, _language, lockedIntFlag)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(Sql, True).CreateDataReader()
        Dim att As EvroLor.UserManagement.UserAttribute

        While dr.Read()
            att = New EvroLor.UserManagement.UserAttribute(SafeReaders.GetValueAsIntegerOrError(dr, "userAttributeID"),
                                                           SafeReaders.GetValueAsString(dr, "userAttribute"),
                                                           SafeReaders.GetValueAsString(dr, "translatedUserAttribute"),
                                                           String.Empty)
            att.DataType = SafeReaders.GetValueAsString(dr, "dataType")
            ' Locked is copied from the argument, not read from a row, so every attribute returned
            ' carries the requested flag.
            att.Locked = locked
            att.Visible = SafeReaders.GetValueAsBooleanOrError(dr, "visible")
            list.Add(att)
        End While

        Return list
    End Function

    Public Function GetUserSkills(userId As ULong) As EvroLor.Utils.SkillList
        Dim skillList As EvroLor.Utils.SkillList = New EvroLor.Utils.SkillList()
        Dim Sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The user ID goes straight into the resource SQL through String.Format.
                Sql = String.Format(My.Resources.Resources.MSSQL_GetUserSkills, userId)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(Sql, True).CreateDataReader()

        While dr.Read()
            Dim skill = New EvroLor.Utils.Skill()
            Dim skillCategory = New EvroLor.Utils.SkillCategory()

            ' A null category ID becomes 0; TestSkillAttendanceOnDates treats category 0 as "no
            ' category" when it builds the message text.
            skillCategory.ID = SafeReaders.GetValueAsInteger(dr, "skillCategoryID").GetValueOrDefault()
            skillCategory.Name = SafeReaders.GetValueAsString(dr, "skillCategoryName")

            skill.ID = SafeReaders.GetValueAsIntegerOrError(dr, "skillID")
            skill.Name = SafeReaders.GetValueAsString(dr, "skillName")
            skill.Category = skillCategory
            ' Percent is loaded from skillValue; a null value becomes 0.
            skill.Percent = SafeReaders.GetValueAsInteger(dr, "skillValue").GetValueOrDefault()
            ' Cleared after Percent is assigned, so a freshly loaded skill starts out marked
            ' unchanged.
            skill.IsPercentChanged = False
            skill.Active = SafeReaders.GetValueAsBoolean(dr, "active").GetValueOrDefault()
            skill.Availability = SafeReaders.GetValueAsInteger(dr, "availability").GetValueOrDefault()

            skillList.Add(skill)
        End While

        dr.Close()
        Return skillList
    End Function

    ''' <summary>
    ''' Convenience overload that only forwards the user's ID.
    ''' </summary>
    Public Function GetUserSkills(usr As EvroLor.UserManagement.User) As EvroLor.Utils.SkillList
        Return GetUserSkills(usr.ID)
    End Function

    Public Function GetSkillDistribution(distSkill As EvroLor.Utils.Skill) As List(Of KeyValuePair(Of EvroLor.UserManagement.User, Integer))
        Dim userIdValueList As List(Of KeyValuePair(Of EvroLor.UserManagement.User, Integer)) = New List(Of KeyValuePair(Of EvroLor.UserManagement.User, Integer))()
        Dim Sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                Sql = String.Format(My.Resources.Resources.MSSQL_GetSkillDistribution, distSkill.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(Sql, True).CreateDataReader()

        While dr.Read()
            ' Only users with a non-zero value are kept; a null skillValue becomes 0 and is
            ' dropped as well. Each user is a light object that carries just the ID, with empty
            ' name strings.
            Dim currentUserID As ULong = SafeReaders.GetValueAsUlong(dr, "userID").GetValueOrDefault()
            Dim skillValue As Integer = SafeReaders.GetValueAsInteger(dr, "skillValue").GetValueOrDefault()
            If skillValue <> 0 Then
                userIdValueList.Add(New KeyValuePair(Of EvroLor.UserManagement.User, Integer)(New EvroLor.UserManagement.User(currentUserID, "", ""),
                                                                                              skillValue))
            End If
        End While

        Return userIdValueList
    End Function

    ''' <summary>
    ''' Returns True if Skillattendance on day is fullfilled.
    ''' </summary>
    ''' <param name="excludedUsers">Users with absence.</param>
    Public Function TestSkillAttendanceOnDate(selectedDate As Date, testSkill As EvroLor.Utils.Skill, excludedUsers As List(Of EvroLor.UserManagement.User)) As Boolean
        ' Example: values A=50, B=30, C=40 with B excluded gives 50+40=90, which passes when
        ' testSkill.Percent is 80 and fails when it is 95.
        Dim distList As List(Of KeyValuePair(Of EvroLor.UserManagement.User, Integer)) = GetSkillDistribution(testSkill)
        distList.RemoveAll(Function(kvp As KeyValuePair(Of EvroLor.UserManagement.User, Integer))
                               ' Excluded users are matched by ID only, so the User instances need
                               ' not be the same objects.
                               Return excludedUsers.Exists(Function(u As EvroLor.UserManagement.User) u.ID = kvp.Key.ID)
                           End Function)

        Return (From kvp As KeyValuePair(Of EvroLor.UserManagement.User, Integer) In distList
                Select kvp.Value).Sum() >= testSkill.Percent
    End Function

    ''' <summary>
    ''' Returns if a skill condition is fulfilled for all given users. 
    ''' Sufficient presence of a skill must always be given for everyday, because the skill presence will be accound on every day individually.
    ''' Sicknesses and vacations will always be counted as absence, not matter if the absence is available within this skill.
    ''' </summary>
    ''' <param name="skills">Output. Returns the skillobjects (all skills which were infringed). May contain activities which are not sufficiently avaiable.</param>
    Public Function TestSkillAttendanceOnDates(dates As List(Of Date),
                                               userExclusionsTimespans As Dictionary(Of ULong, List(Of Tuple(Of DateTime, DateTime))),
                                               ByRef skills As List(Of EvroLor.Utils.Skill), Optional withActionInfo As Boolean = True) As EvroLor.Utils.EntryCreationWarningLevel
        ' Stays 0 when no active skill falls short; otherwise it holds the configured level from
        ' the last failing skill.
        Dim returnValue As EvroLor.Utils.EntryCreationWarningLevel = 0
        ' GetSkills loads Availability and Active but not Percent, so this check compares against
        ' Availability only.
        Dim skillList As EvroLor.Utils.SkillList = GetSkills
        Dim activeSkills = skillList.FindAll(Function(sk As Skill) sk.Active)

        ' Only the exact value "ERROR" gives HardError; any other value, including an empty one,
        ' gives Warning.
        Dim entryColllisionWithSkillsAction As String = GetGlobalParameter("QUALIFIKATIONENE_COLLISION_ACTION", True)
        Dim missingSkillAttendanceWarningLevel As EvroLor.Utils.EntryCreationWarningLevel
        If entryColllisionWithSkillsAction = "ERROR" Then
            missingSkillAttendanceWarningLevel = EvroLor.Utils.EntryCreationWarningLevel.HardError
        Else
            missingSkillAttendanceWarningLevel = EvroLor.Utils.EntryCreationWarningLevel.Warning
        End If

        'iterate skills
        For Each skillObj In activeSkills
            ' Rows with a zero value are already removed by GetSkillDistribution, so the kvp.Value
            ' test below is a second guard.
            Dim distList = GetSkillDistribution(skillObj)

            'collect dates where not all absence availability is excluded and skill value is below skill percent.
            If distList.Exists(Function(kvp As KeyValuePair(Of EvroLor.UserManagement.User, Integer))
                                   ' A skill is examined further only if at least one user holding
                                   ' it has an entry in userExclusionsTimespans. Otherwise the
                                   ' skill is skipped for every date.
                                   Return kvp.Value <> 0 AndAlso userExclusionsTimespans.ContainsKey(kvp.Key.ID)
                               End Function) Then
                'Add skill attendance missing for skill on dates if availability of skill not fulfilled.
                Dim dateSkillAttendanceValueDict = New Dictionary(Of Date, Integer)

                ' Each date is checked separately. Dates must be distinct, because Dictionary.Add
                ' throws on a duplicate key.
                For Each inspectedDate In dates

                    'overlapping users
                    Dim overlappingUsers = distList.FindAll(Function(kvp As KeyValuePair(Of EvroLor.UserManagement.User, Integer))
                                                                ' Each date is tested as a one-day span, from the
                                                                ' date to the same date, against that user's
                                                                ' exclusion spans.
                                                                Return CheckTimespanOverlapWithUserList(kvp.Key, inspectedDate, inspectedDate, userExclusionsTimespans)
                                                            End Function)
                    ' Example: users valued 30 and 20 are reported for a day and Availability is
                    ' 60; the sum is 50, below 60, so that day is stored with 50.
                    Dim skillAttendanceValueOnUsers = (From pair In overlappingUsers Select pair.Value).Sum()

                    If skillAttendanceValueOnUsers < skillObj.Availability Then
                        dateSkillAttendanceValueDict.Add(inspectedDate, skillAttendanceValueOnUsers)
                    End If
                Next

                If dateSkillAttendanceValueDict.Count > 0 Then
                    Dim ai As New EvroLor.Utils.ActionMessageEX
                    Dim skillString As String

                    ' Example: category "Tools" with skill "Welding" gives "Tools - Welding"; with
                    ' category ID 0 only "Welding" is shown.
                    If skillObj.Category.ID = 0 Then
                        skillString = skillObj.Name
                    Else
                        skillString = skillObj.Category.Name & " - " & skillObj.Name
                    End If

                    ' The ByRef list is appended to, never cleared or created here, so the caller
                    ' must pass an existing list and may get entries from several skills.
                    skills.Add(skillObj)

                    ai.AssociatedUser = LoggedUser
                    ai.ShortText = String.Format(My.Resources.MSG_Insufficient_Skill_Presence_Short, skillString)
                    ' The long text repeats the short text, then adds one line per failing date,
                    ' with the date in HOLDATE_DATE_FORMAT followed by "(found/availability)",
                    ' such as "(50/60)".
                    ai.LongText = String.Format(My.Resources.MSG_Insufficient_Skill_Presence_Short, skillString) &
                                  vbNewLine & String.Join(vbNewLine, (From kvp As KeyValuePair(Of Date, Integer) In dateSkillAttendanceValueDict
                                                                                                 Let entryText As String = HOLDATE_DATE_FORMAT & " (" & kvp.Value.ToString & "/" & skillObj.Availability.ToString & ")"
                                                                                                 Select kvp.Key.ToString(entryText, CultureInfo.CurrentCulture)))

                    ' The action type follows the warning level, so a hard error gives
                    ' AufgabeBestaetigung and a warning gives Bestaetigung.
                    If missingSkillAttendanceWarningLevel = EvroLor.Utils.EntryCreationWarningLevel.HardError Then
                        ai.ActionType = EvroLor.Utils.AType.AufgabeBestaetigung
                    Else
                        ai.ActionType = EvroLor.Utils.AType.Bestaetigung
                    End If

                    returnValue = missingSkillAttendanceWarningLevel

                    ' When withActionInfo is False the check has no side effects except filling
                    ' skills, so callers can test a plan without posting a message.
                    If withActionInfo Then
                        InsertActionInfo(ai)
                    End If
                End If
            End If
        Next
        Return returnValue
    End Function

    Public Function GetSkills() As EvroLor.Utils.SkillList
        Dim skillList As EvroLor.Utils.SkillList = New EvroLor.Utils.SkillList()
        Dim Sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                Sql = String.Format(My.Resources.Resources.MSSQL_GetSkills)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(Sql, True).CreateDataReader()

        While dr.Read()
            Dim skill = New EvroLor.Utils.Skill()
            Dim skillCategory = New EvroLor.Utils.SkillCategory()

            ' A null category ID becomes 0, which later marks the skill as having no category.
            skillCategory.ID = SafeReaders.GetValueAsInteger(dr, "skillCategoryID").GetValueOrDefault()
            skillCategory.Name = SafeReaders.GetValueAsString(dr, "skillCategoryName")

            skill.ID = SafeReaders.GetValueAsIntegerOrError(dr, "skillID")
            skill.Name = SafeReaders.GetValueAsString(dr, "skillName")
            skill.Category = skillCategory
            skill.Active = SafeReaders.GetValueAsBoolean(dr, "active").GetValueOrDefault()
            skill.Availability = SafeReaders.GetValueAsInteger(dr, "availability").GetValueOrDefault()

            skillList.Add(skill)
        End While

        dr.Close()
        Return skillList
    End Function

    Public Function GetSkillCategories() As EvroLor.Utils.SkillCategoryList
        Dim skillList As EvroLor.Utils.SkillCategoryList = New EvroLor.Utils.SkillCategoryList()
        Dim Sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                Sql = String.Format(My.Resources.Resources.MSSQL_GetSkillCategories)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(Sql, True).CreateDataReader()

        While dr.Read()
            Dim skillCategory = New EvroLor.Utils.SkillCategory()

            ' Unlike the skill readers, a missing category ID here raises an error instead of
            ' becoming 0.
            skillCategory.ID = SafeReaders.GetValueAsIntegerOrError(dr, "skillCategoryID")
            skillCategory.Name = SafeReaders.GetValueAsString(dr, "skillCategoryName")

            skillList.Add(skillCategory)
        End While

        dr.Close()
        Return skillList
    End Function

    Public Function GetHolidaysByUser(usr As EvroLor.UserManagement.User) As EvroLor.Utils.Datelist
        ' Delegates with the cache on; the date list returned holds the user's holidays.
        Return GetRegionOfUser(usr, True)
    End Function

    Public Function GetRegionOfUser(usr As EvroLor.UserManagement.User, Optional withCache As Boolean = True) As EvroLor.Utils.Datelist
        Dim refresh As Boolean = False
        ' The last calendar date ID is read only once, while it is still 0, and that first load
        ' forces GetHolidays to refresh. Later calls reuse the stored ID.
        If withCache AndAlso (_lastCalendarDateID = 0) Then
            _lastCalendarDateID = GetLastCalendarDateID()
            refresh = True
        End If

        'Gets all Datelists. Method depends on ID for cache entries
        Dim datelists As EvroLor.Utils.DateListCollection = GetHolidays(_lastCalendarDateID, refresh, withCache)
        ' Lists are searched in the order of GetAllDateListsRecursive, and the first list naming
        ' the user by ID wins.
        For Each dl As EvroLor.Utils.Datelist In datelists.GetAllDateListsRecursive()
            For Each u As EvroLor.UserManagement.User In dl.UserList
                If usr.ID = u.ID Then
                    Return dl
                End If
            Next
        Next

        ' When no list contains the user, a new empty list with ID 0 and fixed constructor
        ' arguments is returned instead of Nothing.
        Return New EvroLor.Utils.Datelist(0, String.Empty, EvroLor.Utils.DateListType.Feiertagsliste, Nothing, Nothing, Nothing, &HFFADD8E6, &HFF000000, Nothing)
    End Function

    ''' <param name="ul">Users to check availability</param>
    ''' <param name="startDate">First date to collect availability data</param>
    ''' <param name="endDate">Last day to check availability.</param>
    ''' <param name="ignoreApplications">Whether draft zes and vcs or pending vcs shall be included or discarded.</param>
    Public Function GetUserAvailability(ul As IEnumerable(Of EvroLor.Utils.AbsenceUser), startDate As Date, endDate As Date, ignoreApplications As Boolean, onlySicknessVacation As Boolean) As UserDayInformationList
        Dim teil As UserDayInformationList = New UserDayInformationList()

        For Each u As EvroLor.Utils.AbsenceUser In ul
            ' With ignoreApplications set, entries that are pending or not yet sent (IstPending,
            ' IstNochNichtAbgeschickt) are dropped. The onlySicknessVacation argument is not read
            ' in this method.
            Dim entries = GetCalculationEntriesOfUser(u, startDate, endDate, False, False, True).Where(Function(entry) Not ignoreApplications OrElse (Not entry.IstPending AndAlso Not entry.IstNochNichtAbgeschickt))
            Dim holidays = GetHolidayListOfUser(u)

            ' Day loop for one user, from startDate to endDate inclusive, with times cut off. An
            ' endDate before startDate adds no days for that user.
            Dim processingDate As Date = startDate.Date
            While processingDate <= endDate.Date
                Dim isAbsent = False
                Dim reason = My.Resources.MSG_UserIsPresent
                Dim isWorkDay As Boolean = u.IsWorkDay(processingDate.DayOfWeek)
                If Not isWorkDay Then
                    isAbsent = True
                    reason = My.Resources.MSG_NoWorkingDayForUser
                End If

                Dim isHoliday As Boolean = False
                ' A holiday marks the day absent but keeps the reason text set above.
                Dim userHoliday As EvroLor.Utils.CalendarDate = holidays.FirstOrDefault(Function(calendarDate As EvroLor.Utils.CalendarDate) calendarDate.IsOnDate(processingDate))
                If userHoliday Is Nothing Then
                    isHoliday = False
                Else
                    isHoliday = True
                    isAbsent = True
                End If

                Dim currentEntry = entries.FirstOrDefault(Function(entry) entry.IsOnDate(processingDate))
                If currentEntry IsNot Nothing Then
                    ' A calendar entry on the day overrides the work-day and holiday outcome:
                    ' absence comes from the entry type and the reason becomes its AbsName.
                    isAbsent = currentEntry.Type.IsAbsence
                    reason = currentEntry.Type.AbsName
                End If

                ' When an entry covers the day, the record takes the entry's full start and end;
                ' otherwise it spans only the processed day.
                Dim udi As UserDayInformation = New UserDayInformation() With {
                    .User = u,
                    .InfoStartDate = If(currentEntry IsNot Nothing, currentEntry.EntryStart, processingDate),
                    .InfoEndDate = If(currentEntry IsNot Nothing, currentEntry.EntryEnd, .InfoStartDate),
                    .IsWorkDay = isWorkDay,
                    .IsHoliday = isHoliday,
                    .HolidayDate = userHoliday,
                    .IsAbsent = isAbsent,
                    .CalEntry = currentEntry,
                    .Reason = reason
                }

                teil.Add(udi)

                processingDate = processingDate.AddDays(1)
            End While
        Next

        'loop over all entries add add last one
        Dim gTeil As UserDayInformationList = New UserDayInformationList()
        Dim currentUserDayInfo As UserDayInformation = Nothing
        Dim tmpUserDayInfo As UserDayInformation = New UserDayInformation()
        ' An empty record is appended as an end marker, so the final open run is flushed when the
        ' loop reaches the last index. It is never compared or returned.
        teil.Add(tmpUserDayInfo)
        Dim i As Integer = 0

        ' Merges consecutive records of one user that share IsAbsent and Reason. Example: Mon and
        ' Tue present, Wed entry "X", then the marker. Mon opens a run, Tue extends its end to
        ' Tue, Wed differs so Mon–Tue is emitted and Wed opens a run, and the marker emits Wed. If
        ' ul is empty, the marker becomes the current record and nothing is returned.
        For i = 0 To teil.Count - 1
            If currentUserDayInfo IsNot Nothing AndAlso i = teil.Count - 1 Then
                gTeil.Add(currentUserDayInfo)
                Exit For
            ElseIf currentUserDayInfo Is Nothing Then
                currentUserDayInfo = teil(i)
            ElseIf teil(i).IsAbsent = currentUserDayInfo.IsAbsent AndAlso teil(i).Reason = currentUserDayInfo.Reason AndAlso teil(i).User.ID = currentUserDayInfo.User.ID Then
                ' The end of the first record in the run is overwritten in place, so the objects
                ' in teil are changed as they are merged.
                currentUserDayInfo.InfoEndDate = teil(i).InfoEndDate
            Else
                gTeil.Add(currentUserDayInfo)
                currentUserDayInfo = teil(i)
            End If
        Next

        Return gTeil
    End Function

    Public Function GetExtendedNotificationList_MitInheritance(orgUnit As OrganisationalUnit) As EvroLor.Utils.ExtendedNotificationRuleList
        Dim list As EvroLor.Utils.ExtendedNotificationRuleList = New EvroLor.Utils.ExtendedNotificationRuleList()
        Dim currentOU As OrganisationalUnit = orgUnit

        Dim isEnabled As Boolean = True
        ' The walk stops once the current unit ID is negative. An initial negative ID returns an
        ' empty list.
        While currentOU.ID >= 0
            list.AddRange(GetExtendedNotificationList(currentOU, isEnabled))

            ' The parameter is read on every pass. With "1" the walk climbs to the parent unit and
            ' marks the inherited rules as not enabled; any other value stops after the starting
            ' unit.
            If GetGlobalParameter("PERMISSION_INHERITANCE_MAIL", True) = "1" Then
                currentOU = New OrganisationalUnit(GetParentOrganisationalUnitID(currentOU.ID), "")
                isEnabled = False
            Else
                currentOU = New OrganisationalUnit(-1, "")
            End If
        End While

        Return list
    End Function

    Public Function GetExtendedNotificationList(orgUnit As OrganisationalUnit, Optional isEnabled As Boolean = True) As EvroLor.Utils.ExtendedNotificationRuleList
        Dim notificationList As EvroLor.Utils.ExtendedNotificationRuleList = New EvroLor.Utils.ExtendedNotificationRuleList()
        Dim Sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' Only rules with sendMail set to '1' are selected, and the unit ID is formatted
                ' into the SQL text.
                Sql = String.Format("SELECT * FROM ExtendedNotification WHERE organisationalUnitID = '{0}' AND sendMail = '1'", orgUnit.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(Sql, True).CreateDataReader()

        While dr.Read()
            ' Each row is built inside its own Try, so a row whose user, unit or type lookup fails
            ' is logged and skipped while the rest are still returned.
            Try
                Dim notification = New EvroLor.Utils.ExtendedNotificationRule()

                notification.User = GetUser(SafeReaders.GetValueAsUlongOrError(dr, "userID"), False, False, True, False, False, 1)
                notification.OrgUnit = GetOrganisationalUnitByIDLight(SafeReaders.GetValueAsIntegerOrError(dr, "organisationalUnitID"))
                notification.Type = GetCalendarEntryTypeByID(SafeReaders.GetValueAsIntegerOrError(dr, "calendarEntryTypeID"))
                notification.Status = SafeReaders.GetValueAsString(dr, "calendarEntryChangeTypeID")
                notification.SendMail = SafeReaders.GetValueAsBoolean(dr, "sendMail").GetValueOrDefault()
                notification.IsEnabled = isEnabled

                notificationList.Add(notification)
            Catch ex As Exception
                AppLogManager.Error(ex, LogAppModul.General)
            End Try
        End While

        dr.Close()
        Return notificationList
    End Function

    Public Function GetLastEntryChange(calendarEntryID As ULong) As EvroLor.Utils.CalendarEntryChange
        Dim entryChange As EvroLor.Utils.CalendarEntryChange = Nothing
        Dim Sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                Sql = String.Format(My.Resources.Resources.MSSQL_GetLastEntryChange, calendarEntryID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(Sql, True).CreateDataReader()

        ' Every row overwrites the previous result, so the last row read is returned. With no rows
        ' the result is Nothing; the second and fourth constructor arguments are always empty.
        While dr.Read()
            entryChange = New EvroLor.Utils.CalendarEntryChange(SafeReaders.GetValueAsString(dr, "calendarEntryChangeTypeID"),
                                                                String.Empty,
                                                                SafeReaders.GetValueAsDateTimeOrError(dr, "changeDateTime"),
                                                                Nothing)
        End While

        dr.Close()
        Return entryChange
    End Function

    Public Function YearHasEntriesForUser(userID As ULong, year As Integer) As Boolean
        Dim hasEntries As Boolean = False
        Dim Sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                Sql = String.Format(My.Resources.Resources.MSSQL_YearHasEntries, userID, year)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' True as soon as the query returns at least one row; the row contents are not read.
        If _connection.ThreadSafeQueryCommand(Sql, True).Rows.Count > 0 Then
            hasEntries = True
        End If

        Return hasEntries
    End Function

#End Region

#Region "TEST"

#Region "UserCalendarEntries"

    '27538 Prüfung bei angehaktem Checkbox vormittag/nachmittag
    Public Function HalbTagZEEntryPrufen(calendarEntry As EvroLor.Utils.CalendarEntry) As EvroLor.Utils.CalendarEntry
        Dim result As EvroLor.Utils.CalendarEntry
        ' Returns the same instance it receives and changes it in place for the two absence-day
        ' cases.
        If Not calendarEntry.Type.IsZeAbsenceDays Then
            result = calendarEntry
        ElseIf calendarEntry.Type.IsZeAbsenceDays AndAlso calendarEntry.IstOverTimeCustom Then
            calendarEntry.EndVormittag = False
            calendarEntry.StartNachmittag = False
            result = calendarEntry
        Else
            ' Any other absence-day entry is cut to a single day at its start. If that day is one
            ' of the user's holidays, the day time is forced to "ALL_DAY" before the half-day
            ' flags are cleared.
            calendarEntry.EntryEnd = calendarEntry.EntryStart
            If GetHolidayListOfUser(calendarEntry.User).Any(Function(calendarDate As EvroLor.Utils.CalendarDate) calendarDate.IsOnDate(calendarEntry.EntryStart)) Then
                calendarEntry.EntryDayTime = New EvroLor.Utils.CalendarEntryDayTime("ALL_DAY", "")
            End If

            calendarEntry.EndVormittag = False
            calendarEntry.StartNachmittag = False
            result = calendarEntry
        End If
        Return result
    End Function

#End Region

#End Region

#End Region

End Class
