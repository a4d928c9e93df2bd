' Brings an existing MSSQL database up to the schema and stored procedures this code expects, by
' sending SQL text from My.Resources or built inline through _connection.ThreadSafeQueryCommand.
' Many steps first run a check query and read its existing column from each returned row; if any
' row reads false, a shared flag is set and the matching add, create or fill scripts run. Other
' steps run their scripts on every call. Most steps sit in their own Try with an empty Catch, so a
' failing step is skipped and the next one still runs. The procedure alters in the later part are
' partly unguarded and throw to the caller. The local variables sql, tblX, tblReaderX and
' missingFields are shared by all steps, and the order of steps matters where a later script
' relies on something an earlier one added.
Imports System.Web
Imports MSGLanguage = EvroLor.AbsenceManagement.General.MSGLanguage
Imports EvroLor.addNET.Data.DBContect
Imports GetSkillsAuthorisation = EvroLor.AbsenceManagement.Skill.SkillManager.GetSkillsAuthorisation
Imports EvroLor.AbsenceManagement.Personal
Imports addCore = EvroLor.addNET.Core
Imports EvroLor.addNET
Imports Microsoft.VisualBasic
Imports Microsoft.SqlServer
Imports EvroLor.Utils.Data.DAL.Contect
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils

Partial Public Class AbsenceManager

#Region "Upgrade MSSQL"

	''' <summary>
	''' Takes no input and returns nothing, and works only through _connection and the resource SQL,
	''' running each step strictly in the order written. If the database is unreachable, the guarded
	''' steps fail without a trace and the first unguarded alter further down throws out of the
	''' method.
	''' </summary>
	Private Sub FirstDbUpdate()

		' check FIELD imported in table VacationLimit
		Dim sql As String = String.Empty
		' tblX and tblReaderX are reused by every check below, and each check closes the reader,
		' disposes the table and clears tblX before the next check fills them again.
		Dim tblX As DataTable
		Dim tblReaderX As DataTableReader
		' missingFields is an OR over all returned rows: one row reading false is enough to set
		' it, while a check that returns no rows leaves it False, so nothing is added. It is reset
		' to False before each check so an earlier result cannot trigger the next group.
		Dim missingFields As Boolean = False
		Try
			sql = My.Resources.MSSQL_CheckFieldImported
			' The check result comes back as a DataTable and is read by column name, so the check
			' script must return a column called existing for the loop to see anything.
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				' The fill below names the imported column, so it has to follow the script that
				' runs when the check reported the field missing. If that script throws, the
				' shared Catch skips the fill as well.
				sql = My.Resources.MSSQL_UpdateFieldImported
				_connection.ThreadSafeQueryCommand(sql, True)

				' The UPDATE has no WHERE clause, so it sets every existing row. Running it on
				' each start would reset all rows, which is why it sits inside the missing-field
				' branch. The quoted '0' relies on SQL Server converting the literal to the
				' column's type.
				sql = "UPDATE VacationLimit SET imported = '0'"
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check FIELD leavePaidBeforeExpiry in table VacationLimit 
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckFieldLeavePaidBeforeExpiry
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_UpdateFieldLeavePaidBeforeExpiry
				_connection.ThreadSafeQueryCommand(sql, True)

				' As with imported, this zero fill runs only on the call that finds the column
				' absent, giving all VacationLimit rows created before the column a defined value.
				sql = "UPDATE VacationLimit SET leavePaidBeforeExpiry = '0'"
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check FIELD calculatedChargeInDays in table CalendarEntry
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckFieldCalculatedChargeInDays
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_UpdateFieldCalculatedChargeInDays
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = "UPDATE CalendarEntry SET calculatedChargeInDays = '0'"
				_connection.ThreadSafeQueryCommand(sql, True)

				' These three scripts run only on the first-time path, after the column exists and
				' holds zero in every row, so they can refer to calculatedChargeInDays. A throw in
				' any of them skips the rest of this block.
				sql = My.Resources.MSSQL_UpdateCalculatedChargeInDays01GetCalendarEntriesOfUsers
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = My.Resources.MSSQL_UpdateCalculatedChargeInDays02GetCalendarEntriesOfDeputies
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = My.Resources.MSSQL_UpdateCalculatedChargeInDays03GetCalendarEntriesByTypeList
				_connection.ThreadSafeQueryCommand(sql, True)

			End If

		Catch ex As Exception

		End Try

		' check FIELDS calculatedChargeInDays, cancelApplication, cancelExecution, deputyVacationApprovalEnabled in table CalendarEntryType
		missingFields = False
		Try
			' One check covers four columns, and an absent value in any returned row runs the
			' single update script for all of them. No decision is made here column by column.
			sql = My.Resources.MSSQL_CheckFieldsCalendarEntryType_v1_2
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_UpdateFieldsCalendarEntryType_v1_2
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check procedure CreateRESTSession 
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckRestSession
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			' The same existing-flag pattern guards procedures too. Here a false row leads to
			' running the creation script instead of adding a column.
			If missingFields Then
				sql = My.Resources.MSSQL_CreateRESTSession
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check procedure GetYearLock 
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckYearLock
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_CreateYearLock
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check procedure ExistExtendedNotification 
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckExtendedNotification
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_CreateExtendedNotification
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' create table UserSetting 
		missingFields = False
		Try
			' Table creation has no check in front of it, so the script runs on every call, and
			' any failure is swallowed before the next step.
			sql = My.Resources.MSSQL_CreateUserSetting
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' create table Plugin 
		Try
			sql = My.Resources.MSSQL_CreatePlugin
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' create table PluginUserConfig 
		Try
			sql = My.Resources.MSSQL_CreatePluginUserConfig
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' create table Calculation
		Try
			sql = My.Resources.MSSQL_CreateCalculation
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try


		' add columns Calculation.calculationID
		Try
			' The key addition has its own Try after the Calculation table step, so it is
			' attempted even when the create step threw.
			sql = My.Resources.MSSQL_Add_Calculation_PK
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try


		' check FIELD exchangeSyncOwnInPersonal in table User 
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckFieldExchangeSyncOwnInPersonal
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_UpdateFieldExchangeSyncOwnInPersonal
				_connection.ThreadSafeQueryCommand(sql, True)

				' User is bracketed because it is a reserved word in T-SQL. The statement also
				' sets exchangeSyncMembersInPersonal, so if that column is absent the whole fill
				' fails and the Catch swallows it.
				sql = "UPDATE [User] SET exchangeSyncOwnInPersonal = '0', exchangeSyncMembersInPersonal = '0'"
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check FIELD extraLeaveComment in table CalendarEntry 
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckFieldExtraLeaveComment
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				' Unlike the VacationLimit and CalendarEntry checks above, no fill follows here,
				' so existing rows get no value from this method.
				sql = My.Resources.MSSQL_UpdateFieldExtraLeaveComment
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check Field cancelApplication in Type CalendarEntryType
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckTypeCancelApplication
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			' The six template rows are inserted only on the call that finds cancelApplication
			' missing. On later calls the check reports the field present and the inserts are
			' skipped, so templates deleted afterwards are not restored here.
			If missingFields Then
				sql = My.Resources.MSSQL_UpdateTypeCancelApplication
				_connection.ThreadSafeQueryCommand(sql, True)

				' create Table TextTemplate Mail Entries
				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('MSG_CANCELAPPLICATION', " & vbNewLine &
					"N'Applies to employee: {applicant}" & vbNewLine &
					"{entryType} from {startDate} to {endDate} has been applied for cancelation.'," & vbNewLine &
					"N'Betrifft: {applicant}" & vbNewLine &
					"{entryType} von {startDate} bis {endDate} wurde zur Stornierung beantragt.')"
				' Each vbNewLine inside the quoted text becomes a real line break in the stored
				' message, so the applicant line and the date line are kept as two lines. The
				' braces are stored literally as part of the text.
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('SUBJ_CANCELAPPLICATION', " & vbNewLine &
					"N'{entryType} for {applicant} has been applied for cancelation.'," & vbNewLine &
					"N'{entryType} für {applicant} wurde zur Stornierung beantragt.')"
				' The N prefix makes SQL Server treat the literal as Unicode, which keeps the ü in
				' the German subject intact.
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('MSG_CANCELED', " & vbNewLine &
					"N'Applies to employee: {applicant}" & vbNewLine &
					"{entryType} from {startDate} to {endDate} has been canceled.'," & vbNewLine &
					"N'Betrifft: {applicant}" & vbNewLine &
					"{entryType} von {startDate} bis {endDate} wurde storniert.')"
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('SUBJ_CANCELED', " & vbNewLine &
					"N'{entryType} for {applicant} has been canceled.'," & vbNewLine &
					"N'{entryType} für {applicant} wurde storniert.')"
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('MSG_DISAPPROVED', " & vbNewLine &
					"N'Applies to employee: {applicant}" & vbNewLine &
					"{entryType} from {startDate} to {endDate} has been disapproved.'," & vbNewLine &
					"N'Betrifft: {applicant}" & vbNewLine &
					"{entryType} von {startDate} bis {endDate} wurde abgelehnt.')"
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('SUBJ_DISAPPROVED', " & vbNewLine &
					"N'{entryType} for {applicant} has been disapproved.'," & vbNewLine &
					"N'{entryType} für {applicant} wurde abgelehnt.')"
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		'Add new TextTemplates
		missingFields = False
		Try
			' This type script runs on every call, unlike the template inserts below, which are
			' guarded by their own existence count.
			sql = My.Resources.MSSQL_UpdateTypeDeputyApproval
			_connection.ThreadSafeQueryCommand(sql, True)

			' create Table TextTemplate Mail Entries
			sql = "SELECT count(*) AS existing FROM TextTemplate WHERE textTemplateID = 'MSG_DEPUTYAPPROVED'"
			' The check is inline here: count(*) aliased as existing always returns exactly one
			' row. With no MSG_DEPUTYAPPROVED row the count is 0, which is expected to read as
			' false and set missingFields; with one row the count is 1 and both inserts are
			' skipped.
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader
			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop
			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing
			' Only the MSG key is counted, so a database that holds MSG_DEPUTYAPPROVED but not
			' SUBJ_DEPUTYAPPROVED does not get the subject row.
			If missingFields Then
				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('MSG_DEPUTYAPPROVED', " & vbNewLine &
					"N'Applies to employee: {applicant}" & vbNewLine &
					"Deputation for {entryType} from {startDate} to {endDate} has been approved.'," & vbNewLine &
					"N'Betrifft: {applicant}" & vbNewLine &
					"Stellvertretung für {entryType} von {startDate} bis {endDate} wurde genehmigt.')"
				_connection.ThreadSafeQueryCommand(sql, True)

				sql = "INSERT INTO TextTemplate " & vbNewLine &
					"(textTemplateID, textTemplate, textTemplate_DE) " & vbNewLine &
					"VALUES " & vbNewLine &
					"('SUBJ_DEPUTYAPPROVED', " & vbNewLine &
					"N'Deputation for {entryType} for {applicant} has been approved.'," & vbNewLine &
					"N'Stellvertretung bei {entryType} für {applicant} wurde genehmigt.')"
				_connection.ThreadSafeQueryCommand(sql, True)
			End If
		Catch ex As Exception

		End Try


		missingFields = False
		Try
			' The deputy disapproval, partial approval and recalculation scripts run on every
			' call, each in its own Try, so one failing does not stop the next.
			sql = My.Resources.MSSQL_UpdateTypeDeputyDisapproval
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateTypePartialApproval
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateTypeRecalculation
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' check Field mailMsgApplied in Type User
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckMSGApplied
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_UpdateMSGApplied
				_connection.ThreadSafeQueryCommand(sql, True)

			End If

		Catch ex As Exception

		End Try

		' check FIELD changeGuid in table calendarEntryChange 
		missingFields = False
		Try
			sql = My.Resources.MSSQL_CheckFieldChangeGuid
			tblX = _connection.ThreadSafeQueryCommand(sql, True)
			tblReaderX = tblX.CreateDataReader

			Do While tblReaderX.Read
				If Not SafeReaders.GetValueAsBooleanOrDefault(tblReaderX, "existing", False) Then
					missingFields = True
				End If
			Loop

			tblReaderX.Close()
			tblX.Dispose()
			tblX = Nothing

			If missingFields Then
				sql = My.Resources.MSSQL_AddFieldChangeGuid
				_connection.ThreadSafeQueryCommand(sql, True)
			End If

		Catch ex As Exception

		End Try

		' check FIELD userDefinedApproval in table calendarEntryType 
		missingFields = False
		Try
			' From here most column steps run without a check, and the add and update scripts
			' execute on every call. Add and update share one Try here, so when the add throws,
			' the update is skipped.
			sql = My.Resources.MSSQL_AddFieldUserDefinedApproval
			_connection.ThreadSafeQueryCommand(sql, True)

			sql = My.Resources.MSSQL_UpdateFieldUserDefinedApproval
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception
			' This is the only Catch in the method that records anything: the exception goes to
			' AppLogManager under the General module, and the method carries on with the next
			' block.
			AppLogManager.Error(ex, LogAppModul.General)
		End Try

		' check FIELD approvalCount in table calendarEntry 
		Try
			' Same add-then-update pairing in a single Try, but a failure here is swallowed
			' without logging.
			sql = My.Resources.MSSQL_AddFieldEntryApprovalCount
			_connection.ThreadSafeQueryCommand(sql, True)

			sql = My.Resources.MSSQL_UpdateFieldEntryApprovalCount
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD userID in table calendarEntryExclusion 
		Try
			sql = My.Resources.MSSQL_AddFieldExclusionUserID
			_connection.ThreadSafeQueryCommand(sql, True)

			sql = My.Resources.MSSQL_UpdateFieldExclusionUserID
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD substitutionRequired in table CalendarEntryType 
		Try
			' Add and update are split into separate Try blocks, so the update for
			' substitutionRequired still runs when the add throws. The same split is used for
			' substitutionLimit and substitutionLimitAction below.
			sql = My.Resources.MSSQL_AddField_SubstitutionRequired
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateField_SubstitutionRequired
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try
		Try
			sql = My.Resources.MSSQL_AddField_SubstitutionLimit
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateField_SubstitutionLimit
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_AddField_SubstitutionLimitAction
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateField_SubstitutionLimitAction
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' ExchangeAddress and Memo have no matching update step; only their add scripts run.
		Try
			sql = My.Resources.MSSQL_AddField_ExchangeAddress
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try
		Try
			sql = My.Resources.MSSQL_AddField_Memo
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' check FIELD deputyApproved in table CalendarEntry 
		Try
			' The CalendarEntry approval columns use the split pattern too, so every update here
			' is attempted on every call whatever the outcome of its add.
			sql = My.Resources.MSSQL_AddFieldDeputyApproved
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateFieldDeputyApproved
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' check FIELD approvalNeeded in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_AddFieldApprovalNeeded
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateFieldApprovalNeeded
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' check FIELD approveCount in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_AddFieldApproveCount
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateFieldApproveCount
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' check FIELD approved in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_AddFieldApproved
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateFieldApproved
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' check FIELD listData in table CalendarEntryType 
		Try
			sql = My.Resources.MSSQL_AddFieldListData
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD class in table CalendarEntryType 
		Try
			' Unlike its neighbours, the class step runs only an update script, with no add before
			' it.
			sql = My.Resources.MSSQL_UpdateFieldClass
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD useDayCalculation in table CalendarEntryType 
		Try
			sql = My.Resources.MSSQL_AddField_UseDaysCalculation
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD validCalculation in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_AddField_ValidCalculation
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD notes in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_AddField_Notes
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD carriedLeaveIsModified in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_AddField_CarriedLeaveIsModified
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD subtractedFromZE in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_AddField_SubtractedFromZE
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check FIELD Add_Calendar_ZEClasses in table CalendarEntry 
		Try
			sql = My.Resources.MSSQL_Add_CalClass_ZEClasses
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try


		' check Authorisation UM_USR_SHOW_DEACTIVATED
		Try
			' Authorisation entries come from resource scripts run on every call, and nothing here
			' checks for an existing entry before running them.
			sql = My.Resources.MSSQL_AddAuthorisation_UM_USR_SHOW_DEACTIVATED
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' check Authorisation UM_USR_RESTRICTED_TIMELINE
		Try
			sql = My.Resources.MSSQL_AddAuthorisation_UM_USR_RESTRICTED_TIMELINE
			_connection.ThreadSafeQueryCommand(sql, True)

		Catch ex As Exception

		End Try

		' add Authorisation UM_USR_ALLOW_PRINT in table DevAuth 
		Try
			sql = My.Resources.MSSQL_AddAuthorisation_UM_USR_ALLOW_PRINT
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		' check FIELD showActionLinks in table calendarEntryType
		Try
			sql = My.Resources.MSSQL_AddField_ShowActionLinks
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		' check FIELD exchangeStoreID in table Calendar Entry
		Try
			sql = My.Resources.MSSQL_AddField_exchangeStoreID
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		' Extended Mail Templates for Groupware 4.4 
		Try
			' The mail template script runs on every call after the earlier inline template
			' inserts, and no check is tied to it.
			sql = My.Resources.MSSQL_Update_Mail_Templates
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		' check FIELD manuallySet in table CalendarEntry
		Try
			sql = My.Resources.MSSQL_AddField_ManuallySet
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateFieldManuallySet
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' check FIELD setByUserID in table CalendarEntry
		Try
			sql = My.Resources.MSSQL_AddField_SetByUserID
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		Try
			sql = My.Resources.MSSQL_UpdateFieldSetByUserID
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception

		End Try

		' The constraint updates run only when this query returns a row, that is, when the
		' User table already has users.
		If TableHasRows("SELECT TOP 1 userID FROM [USER]") Then
			' UPDATES TO 4.4.015 in older databases

			' Drop Constraints for table CalendarEntryType
			' DF_CalendarEntryType_substitutionRequired
			Try
				' These three constraint scripts run only when the row check above finds a user.
				' An empty User table skips all three, and each is tried independently of the
				' others.
				sql = My.Resources.MSSQL_UpdateSubstitutionRequiredConstraint
				_connection.ThreadSafeQueryCommand(sql, True)
			Catch ex As Exception
			End Try

			' DF_CalendarEntryType_substitutionLimit
			Try
				sql = My.Resources.MSSQL_UpdateSubstitutionLimitConstraint
				_connection.ThreadSafeQueryCommand(sql, True)
			Catch ex As Exception
			End Try

			' DF_CalendarEntryType_substitutionLimitAction
			Try
				sql = My.Resources.MSSQL_UpdateSubstitutionLimitActionConstraint
				_connection.ThreadSafeQueryCommand(sql, True)
			Catch ex As Exception
			End Try

		End If

		' Update StoredProcedures for column "WITH USERNAME" Gr45

		Try
			' Each of these four procedure alters has its own Try, so one failing alter does not
			' block the other three.
			sql = My.Resources.MSSQL_AlterGetCalendarEntryByID
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		Try
			sql = My.Resources.MSSQL_AlterGetOvertimeEntriesOfUsers
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		Try
			sql = My.Resources.MSSQL_AlterGetOvertimeEntriesOfUser
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		Try
			sql = My.Resources.MSSQL_AlterGetReportsCalendarEntry
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try


		' Update Stored Procedures without checking
		sql = My.Resources.MSSQL_AlterSetCalendarEntry
		' From here the commands run without a Try. Any exception leaves FirstDbUpdate at once and
		' reaches the caller, skipping every remaining alter, the plugin and calculation
		' procedures, and the index steps at the end.
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetUser
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetUserByLoginData
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetUserList
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetUserListByName
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetCalendarEntriesOfUsers
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AltergetOrganisationalUnitAuthorisation
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterSetUser
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetCalendarEntryTypes
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterSetCalendarEntryType
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterSetUserMailMessage
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterSetVacationLimit
		_connection.ThreadSafeQueryCommand(sql, True)

		' check PLUGIN Procedures
		sql = String.Format(My.Resources.MSSQL_CheckCreateStoredProcedure, "GetPlugins")
		' String.Format puts the procedure name into the format placeholder of the shared check
		' template, and each check runs right before the alter for the same name. The same pairing
		' is used for the other plugin procedures, GetEntriesForCurrentView and the calculation
		' procedures.
		_connection.ThreadSafeQueryCommand(sql, True)
		sql = My.Resources.MSSQL_AlterGetPlugins
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = String.Format(My.Resources.MSSQL_CheckCreateStoredProcedure, "SetPlugin")
		_connection.ThreadSafeQueryCommand(sql, True)
		sql = My.Resources.MSSQL_AlterSetPlugin
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = String.Format(My.Resources.MSSQL_CheckCreateStoredProcedure, "GetPluginUserConfig")
		_connection.ThreadSafeQueryCommand(sql, True)
		sql = My.Resources.MSSQL_AlterGetPluginUserConfig
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = String.Format(My.Resources.MSSQL_CheckCreateStoredProcedure, "SetPluginUserConfig")
		_connection.ThreadSafeQueryCommand(sql, True)
		sql = My.Resources.MSSQL_AlterSetPluginUserConfig
		_connection.ThreadSafeQueryCommand(sql, True)

		' UPDATES TO 4.4.015


		sql = My.Resources.MSSQL_AlterDeleteSkillCategory
		' The two skill procedure alters run with no preceding check and no Try.
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterSetSkill
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = String.Format(My.Resources.MSSQL_CheckCreateStoredProcedure, "GetEntriesForCurrentView")
		_connection.ThreadSafeQueryCommand(sql, True)
		sql = My.Resources.MSSQL_AlterGetEntriesForCurrentView
		_connection.ThreadSafeQueryCommand(sql, True)


		Try
			' GetCalendarEntriesOfDeputies is created only when ExistStoredProcedure reports it
			' absent, and that creation is guarded. The alter right after it is not guarded, so if
			' the alter throws, the method ends there.
			If Not ExistStoredProcedure("GetCalendarEntriesOfDeputies") Then
				sql = My.Resources.MSSQL_CreateGetCalendarEntriesOfDeputies
				_connection.ThreadSafeQueryCommand(sql, True)
			End If
		Catch ex As Exception
		End Try


		sql = My.Resources.MSSQL_AlterGetCalendarEntriesOfDeputies
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetCalendarEntriesByTypeList
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = My.Resources.MSSQL_AlterGetDeletedUserList
		_connection.ThreadSafeQueryCommand(sql, True)

		' check CALCULATION Procedures
		sql = String.Format(My.Resources.MSSQL_CheckCreateStoredProcedure, "GetCalculation")
		' The calculation procedures use the same format-then-alter pairing, and they run well
		' after the Calculation table and key steps near the start.
		_connection.ThreadSafeQueryCommand(sql, True)
		sql = My.Resources.MSSQL_AlterGetCalculation
		_connection.ThreadSafeQueryCommand(sql, True)

		sql = String.Format(My.Resources.MSSQL_CheckCreateStoredProcedure, "SetCalculation")
		_connection.ThreadSafeQueryCommand(sql, True)
		sql = My.Resources.MSSQL_AlterSetCalculation
		_connection.ThreadSafeQueryCommand(sql, True)

		' UPDATES TO 4.4.016

		sql = My.Resources.MSSQL_AlterGetHolidays
		' GetHolidays is the last unguarded alter, and so the last point where an exception can
		' end the method. The index steps after it each have their own Try.
		_connection.ThreadSafeQueryCommand(sql, True)

		Try
			' The index updates run last, after all procedures. Each is independent, so a failing
			' index script skips only itself.
			sql = My.Resources.MSSQL_UpdateIndexCalendarEntryChange
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		Try
			sql = My.Resources.MSSQL_UpdateIndexCalendarEntry
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		Try
			sql = My.Resources.MSSQL_UpdateIndexUserAttribute
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try


		Try
			sql = My.Resources.MSSQL_UpdateIndexCalenderEntryChangeID
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try

		Try
			' This index step refers to Calculation and runs after both the table creation and the
			' key addition attempted earlier in the method.
			sql = My.Resources.MSSQL_UpdateIndexCalculationCalendarEntryID
			_connection.ThreadSafeQueryCommand(sql, True)
		Catch ex As Exception
		End Try


	End Sub



#End Region

End Class
