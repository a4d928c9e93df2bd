Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports EvroLor.Utils.Extensions

Partial Public Class AbsenceManager

#Region "Script Version 1"

    ''' <summary>
    ''' Version1 applies the version 1 schema steps in a fixed order. Most steps first check
    ''' whether their table, column or procedure is present, so running Version1 again repeats
    ''' nothing that already succeeded. Steps after the first sit in their own Try, so a failure
    ''' there does not stop the next step. Steps that depend on a failed one then fail as well.
    ''' </summary>
    Private Sub Version1()
        ' sql is the one buffer every step fills before its call. Each step assigns a new
        ' statement before sending it, so no text carries over from an earlier step into a later
        ' command.
        Dim sql As String

        '' TABLES:

        ' new tables:
        If Not DatabaseTableExists("UserTreeViewSettings") Then
            ' This step has no Try of its own. An exception here leaves Version1, and none of
            ' the later steps run.
            sql = "CREATE TABLE [dbo].[UserTreeViewSettings] (
	[treeID] [bigint] IDENTITY(1,1) NOT NULL,
	[userID] [bigint] NOT NULL DEFAULT (0),
	[unitID] [int] NOT NULL DEFAULT (0),
	[IsExpanded] [bit] NOT NULL DEFAULT (1),
	[IsChecked] [bit] NOT NULL DEFAULT (0),
	[treeViewEnum] [int] NOT NULL DEFAULT (0),
PRIMARY KEY CLUSTERED (
	[treeID] ASC
) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]"

            ' The table and its clustered key on treeID go out as one CREATE statement. Every
            ' column except treeID has a default, so an insert naming no columns stores userID 0,
            ' unitID 0, IsExpanded 1, IsChecked 0 and treeViewEnum 0.
            _connection.ThreadSafeQueryCommand(sql, True)
        End If

        Try
            ' typId is declared here with DEFAULT (1), and the later step that adds typId to
            ' existing Gruppe tables uses the same type and default; the two must stay equal.
            ' Creation times are datetimeoffset and change times are datetime, so the two
            ' columns do not carry the same kind of value.
            If Not DatabaseTableExists("Gruppe") Then
                ' bezeichnung, erstelltUserID and erstelltAm are NOT NULL without a default, so
                ' every insert into Gruppe must supply them. kommentar, aktiv, geloescht and typId
                ' fall back to '', 1, 0 and 1.
                sql = "CREATE TABLE [dbo].[Gruppe] (
    [id] [bigint] IDENTITY(1,1) NOT NULL,
    [bezeichnung] [nvarchar](512) NOT NULL,
    [kommentar] [nvarchar](2048) NOT NULL DEFAULT (''),
    [vFarbe] [int] NULL,
    [hFarbe] [int] NULL,
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [geloescht] [bit] NOT NULL DEFAULT ((0)),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL,
    [typId] [int] NOT NULL DEFAULT (1)
PRIMARY KEY CLUSTERED (
    [id] ASC
) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]"

                ' When Gruppe already exists, DatabaseTableExists skips this step, so this column
                ' list never reaches an existing table. Columns missing there are added only by
                ' the separate ALTER steps further down.
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Gruppen (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"

            ' The exception is logged and Version1 goes on. When Gruppe was not created, the
            ' Gruppe_Kontext step below then fails on its foreign key and is logged as well.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            ' Gruppe_Kontext has a foreign key to Gruppe(id), so it must follow the Gruppe
            ' step; if Gruppe is missing, the batch fails and is logged. CREATE TABLE and both
            ' ALTER statements go to the server as one batch. versatzEnde is in this column
            ' list and is also added by a later step for tables created without it.
            If Not DatabaseTableExists("Gruppe_Kontext") Then
                ' gruppeId, kontextTypId, kontextId, gueltigVon, erstelltUserID and erstelltAm
                ' must be given on every insert, while gueltigBis may stay NULL. The constraint is
                ' added WITH CHECK and then enabled, so each gruppeId must name an existing Gruppe
                ' id.
                sql = "CREATE TABLE [dbo].[Gruppe_Kontext] (
    [id] [bigint] IDENTITY(1,1) NOT NULL,
	[gruppeId] [bigint] NOT NULL,
	[kontextTypId] [int] NOT NULL,
	[kontextId] [bigint] NOT NULL,
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [geloescht] [bit] NOT NULL DEFAULT ((0)),
    [gueltigVon] [datetimeoffset](7) NOT NULL,
    [gueltigBis] [datetimeoffset](7) NULL,
    [vFarbe] [int] NULL,
    [hFarbe] [int] NULL,
    [versatzEnde] [int] NOT NULL DEFAULT ((0)),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
PRIMARY KEY CLUSTERED (
    [id] ASC
) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
ALTER TABLE [dbo].[Gruppe_Kontext]  WITH CHECK ADD  CONSTRAINT [FK_Gruppe_Kontext_Gruppe] FOREIGN KEY([gruppeId])
REFERENCES [dbo].[Gruppe] ([id])
ALTER TABLE [dbo].[Gruppe_Kontext] CHECK CONSTRAINT [FK_Gruppe_Kontext_Gruppe]"

                ' The batch is not wrapped in a transaction. If the CREATE part runs and an ALTER
                ' then fails, the table stays without its foreign key. On later runs the table
                ' exists, so this step is skipped and the constraint is not attempted again.
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Zeitprofile (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"

            ' Logged, and Version1 continues with Zeitprofil, which depends on neither Gruppe
            ' table.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            If Not DatabaseTableExists("Zeitprofil") Then
                ' Zeitprofil keeps one nullable from/to datetime pair per day suffix plus two
                ' pause pairs, so any pair may be left empty. arbeitszeit and prioritaet are
                ' not in this column list. The next two steps add them, including to a table
                ' just created here.
                sql = "CREATE TABLE [dbo].[Zeitprofil] (
    [id] [bigint] IDENTITY(1,1) NOT NULL,
    [bezeichnung] [nvarchar](512) NOT NULL,
    [kurzbezeichnung] [nvarchar](64) NOT NULL DEFAULT (''),
    [kommentar] [nvarchar](2048) NOT NULL DEFAULT (''),
    [vonArbeitZeitMo] [datetime] NULL,
    [bisArbeitZeitMo] [datetime] NULL,
    [vonArbeitZeitDi] [datetime] NULL,
    [bisArbeitZeitDi] [datetime] NULL,
    [vonArbeitZeitMi] [datetime] NULL,
    [bisArbeitZeitMi] [datetime] NULL,
    [vonArbeitZeitDo] [datetime] NULL,
    [bisArbeitZeitDo] [datetime] NULL,
    [vonArbeitZeitFr] [datetime] NULL,
    [bisArbeitZeitFr] [datetime] NULL,
    [vonArbeitZeitSa] [datetime] NULL,
    [bisArbeitZeitSa] [datetime] NULL,
    [vonArbeitZeitSo] [datetime] NULL,
    [bisArbeitZeitSo] [datetime] NULL,
    [vonPauseZeit] [datetime] NULL,
    [bisPauseZeit] [datetime] NULL,
    [vonPause2Zeit] [datetime] NULL,
    [bisPause2Zeit] [datetime] NULL,
    [vFarbe] [int] NULL,
    [hFarbe] [int] NULL,
    [dauer] [int] NULL,
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [geloescht] [bit] NOT NULL DEFAULT ((0)),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
PRIMARY KEY CLUSTERED (
    [id] ASC
) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]"

                ' Each von/bis pair is two independent nullable datetime columns, and no check
                ' ties one to the other, so a stored bis may lie before its von. dauer is a
                ' nullable int with no default.
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Zeitprofile (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"

            ' When this CREATE fails, the two column steps below find no Zeitprofil and skip
            ' themselves through their DatabaseTableExists guard, so only this failure is logged.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            ' This runs after the Zeitprofil CREATE, so a new database gets arbeitszeit in the
            ' same pass. The DatabaseTableExists guard skips it when the table is missing. NOT
            ' NULL with DEFAULT (0) fills existing profiles with 0.
            If DatabaseTableExists("Zeitprofil") AndAlso Not DatabaseColumnExists("Zeitprofil", "arbeitszeit") Then
                ' Inserts that later omit arbeitszeit also store 0, the same value existing rows
                ' get from this ALTER.
                sql = "ALTER TABLE [dbo].[Zeitprofil] ADD [arbeitszeit] [bit] NOT NULL DEFAULT (0)"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Zeitprofile (add Spalten für arbeitszeit) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"
            ' Logged. prioritaet below has its own Try and guard, so it is still attempted.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            ' prioritaet is added the same way, and existing profiles get 0.
            If DatabaseTableExists("Zeitprofil") AndAlso Not DatabaseColumnExists("Zeitprofil", "prioritaet") Then
                ' Inserts that omit prioritaet also store 0.
                sql = "ALTER TABLE [dbo].[Zeitprofil] ADD [prioritaet] [int] NOT NULL DEFAULT (0)"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Zeitprofile (add Spalte für prioritaet) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            ' Both Gruppe_Kontext columns share one Try, so a failing first ALTER also skips
            ' versatzEnde until the next run. versatzEnde is already part of the CREATE above;
            ' this check only adds it to tables created without it.
            If DatabaseTableExists("Gruppe_Kontext") Then
                ' Gruppe_Kontext gets prioritaet as an int NOT NULL DEFAULT (0), like Zeitprofil,
                ' so every existing context row reads 0 until it is changed.
                If Not DatabaseColumnExists("Gruppe_Kontext", "prioritaet") Then
                    sql = "ALTER TABLE [dbo].[Gruppe_Kontext] ADD [prioritaet] [int] NOT NULL DEFAULT (0)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("Gruppe_Kontext", "versatzEnde") Then
                    sql = "ALTER TABLE [dbo].[Gruppe_Kontext] ADD [versatzEnde] [int] NOT NULL DEFAULT (0)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Gruppe_Kontext (add Spalte für prioritaet) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"
            ' Logged. The Gruppe typId step below does not depend on Gruppe_Kontext and still
            ' runs.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            ' Existing groups get typId 1, the same default the CREATE uses.
            If DatabaseTableExists("Gruppe") AndAlso Not DatabaseColumnExists("Gruppe", "typId") Then
                ' A Gruppe created earlier in this pass already has typId, so the guard skips this
                ' statement for it. Only an older Gruppe table takes this branch.
                sql = "ALTER TABLE [dbo].[Gruppe] ADD [typId] [int] NOT NULL DEFAULT (1)"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Gruppe (add Spalte für typId) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            ' User is a reserved word in T-SQL, hence the brackets. StellvertreterGruppe is
            ' nullable without a default, so existing users get NULL.
            If DatabaseTableExists("User") AndAlso Not DatabaseColumnExists("User", "StellvertreterGruppe") Then
                ' No foreign key is declared for StellvertreterGruppe, so the stored value is not
                ' checked against any Gruppe id.
                sql = "ALTER TABLE [dbo].[User] ADD [StellvertreterGruppe] [bigint] NULL"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Gruppe (add Spalte für StellvertreterGruppe) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        ' new fields:
        Try
            ' All nine UserWorkDay columns share one Try, so the first failing ALTER skips the
            ' rest. Each skipped one is retried on the next run, since every ALTER has its own
            ' existence check.
            If DatabaseTableExists("UserWorkDay") Then
                If Not DatabaseColumnExists("UserWorkDay", "id") Then
                    ' Adding an IDENTITY column numbers the existing rows, and a table may
                    ' hold only one identity column. This id later becomes the primary key.
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [id] [bigint] IDENTITY(1, 1) Not NULL"

                    ' If this ALTER fails, none of the eight columns below is attempted on this
                    ' pass. The ADD PRIMARY KEY (id) step near the end then also fails for lack of
                    ' the column.
                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("UserWorkDay", "geloescht") Then
                    ' geloescht and aktiv are the filters GetUserWorkDays applies. Existing rows
                    ' read 0 and 1 through these defaults, so they stay visible to it.
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [geloescht] [bit] NOT NULL DEFAULT (0)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("UserWorkDay", "aktiv") Then
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [aktiv] [bit] NOT NULL DEFAULT (1)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("UserWorkDay", "gueltigVon") Then
                    ' gueltigVon has no default, so existing rows and inserts that omit it carry
                    ' NULL.
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [gueltigVon] [DateTimeOffset](7) NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("UserWorkDay", "prozentual") Then
                    ' prozentual is NOT NULL with DEFAULT (100), so existing rows read 100.
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [prozentual] [float] NOT NULL DEFAULT (100)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("UserWorkDay", "erstelltUserID") Then
                    ' The four audit columns are nullable without defaults, so rows that
                    ' existed before keep NULL in them.
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [erstelltUserID] [bigint] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("UserWorkDay", "erstelltAm") Then
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [erstelltAm] [DateTimeOffset](7) NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                ' geaendertUserID and geaendertAm stay NULL on existing rows. DeleteUserWorkDays
                ' and SetUserWorkDay further down set geaendertAm, but no statement in Version1
                ' sets geaendertUserID.
                If Not DatabaseColumnExists("UserWorkDay", "geaendertUserID") Then
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [geaendertUserID] [bigint] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("UserWorkDay", "geaendertAm") Then
                    sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [geaendertAm] [DateTime] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für UserWorkDay (add acht Spalten) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()}): {ex.ToString()}"
            ' Logged. OrganisationalUnit below has its own Try and guards.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Exit Try
        End Try

        Try
            ' Same four nullable audit columns as on UserWorkDay; existing units keep NULL.
            If DatabaseTableExists("OrganisationalUnit") Then
                If Not DatabaseColumnExists("OrganisationalUnit", "erstelltUserID") Then
                    ' Each of the four OrganisationalUnit columns has its own existence check. A
                    ' pass that stopped after two of them adds only the remaining two on the next
                    ' run.
                    sql = "ALTER TABLE [dbo].[OrganisationalUnit] ADD [erstelltUserID] [bigint] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("OrganisationalUnit", "erstelltAm") Then
                    sql = "ALTER TABLE [dbo].[OrganisationalUnit] ADD [erstelltAm] [DateTimeOffset](7) NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("OrganisationalUnit", "geaendertUserID") Then
                    sql = "ALTER TABLE [dbo].[OrganisationalUnit] ADD [geaendertUserID] [bigint] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
                If Not DatabaseColumnExists("OrganisationalUnit", "geaendertAm") Then
                    sql = "ALTER TABLE [dbo].[OrganisationalUnit] ADD [geaendertAm] [DateTime] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
            End If
        Catch ex As Exception
            ' The message names this step and the version of the executing assembly, which is read
            ' through reflection when the failure happens.
            Dim msg = $"Tabelle für OrganisationalUnit (add acht Spalten) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            ' This overload receives msg together with the exception, so the log entry carries the
            ' step name and the version.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        '' STORED PROCEDURES:

        ' updates GetUserWorkDays
        '  - Orderby weekDayID asc
        Try
            sql = ""
            ' CREATE PROCEDURE fails when the procedure exists and ALTER PROCEDURE fails when
            ' it does not, so ExistStoredProcedure picks the verb. CREATE PROCEDURE must also
            ' be the only statement in its batch, which is why each procedure goes out as its
            ' own command.
            If Not ExistStoredProcedure("GetUserWorkDays") Then
                ' GetUserWorkDays is redefined again near the end of Version1 with an extra
                ' HistArbeitszeitDef filter. When that later step succeeds, its text is what
                ' stays in the database, so a change to the query belongs in both places.
                ' Creating a procedure checks column names against tables that already exist.
                ' This step therefore needs geloescht and aktiv from the UserWorkDay step
                ' above.
                sql = "CREATE PROCEDURE [dbo].[GetUserWorkDays]
	@userID BIGINT
AS
BEGIN
	SELECT userID, UserWorkDay.weekDayID, WeekDayIdentity.WeekDayLabel, workTime
	FROM UserWorkDay
	JOIN WeekDayIdentity ON UserWorkDay.weekDayID = WeekDayIdentity.weekDayID
	WHERE userID = @userID AND geloescht = 0 AND aktiv = 1
	ORDER BY UserWorkDay.weekDayID ASC
END"
            Else
                ' The ALTER text matches the CREATE text above. Both join WeekDayIdentity with an
                ' inner join, so a UserWorkDay row whose weekDayID has no WeekDayIdentity row is
                ' not returned. Rows come back in weekDayID order.
                sql = "ALTER PROCEDURE [dbo].[GetUserWorkDays]
	@userID BIGINT
AS
BEGIN
	SELECT userID, UserWorkDay.weekDayID, WeekDayIdentity.WeekDayLabel, workTime
	FROM UserWorkDay
	JOIN WeekDayIdentity ON UserWorkDay.weekDayID = WeekDayIdentity.weekDayID
	WHERE userID = @userID AND geloescht = 0 AND aktiv = 1
	ORDER BY UserWorkDay.weekDayID ASC
END"
            End If

            ' When this fails, the procedure keeps whatever definition it had. The final
            ' GetUserWorkDays ALTER can still replace it later in the pass, provided the procedure
            ' exists by then.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'GetUserWorkdays' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        ' Update Calculation table for storing earlier factors in dayMultiplierNeu
        Try

            ' Each new Calculation column is filled right after it is added, inside the same
            ' branch. Once the column exists, that branch is skipped on every later run, so
            ' each copy is tied to the pass that adds its column.
            If DatabaseTableExists("Calculation") Then
                If Not DatabaseColumnExists("Calculation", "dayMultiplierNeu") Then
                    sql = "ALTER TABLE [dbo].[Calculation] ADD [dayMultiplierNeu] [float] NOT NULL DEFAULT (0)"

                    _connection.ThreadSafeQueryCommand(sql, True)

                    ' Every existing row gets dayMultiplierNeu equal to its dayMultiplier, so
                    ' a row with dayMultiplier 0.5 reads 0.5 in both columns. CorrectionInfo
                    ' is set to 12 on all rows.
                    sql = "UPDATE [dbo].[Calculation] SET [dayMultiplierNeu] = [dayMultiplier], [CorrectionInfo] = 12"

                    ' If this UPDATE fails, dayMultiplierNeu stays 0 on every row and the Catch
                    ' skips the remaining Calculation columns on this pass. The column now exists,
                    ' so later runs do not repeat the copy.
                    _connection.ThreadSafeQueryCommand(sql, True)

                End If

                If Not DatabaseColumnExists("Calculation", "dayMultiplierSave") Then
                    ' NOT NULL DEFAULT (0) first gives every row 0, and the copy below then
                    ' replaces that value.
                    sql = "ALTER TABLE [dbo].[Calculation] ADD [dayMultiplierSave] [float] NOT NULL DEFAULT (0)"

                    _connection.ThreadSafeQueryCommand(sql, True)

                    ' Blocks the calling thread for 20 milliseconds between the ALTER and the
                    ' copy. The dayMultiplierNeu branch above has no such pause.
                    Thread.Sleep(20)

                    ' dayMultiplierSave receives the same per-row copy of dayMultiplier.
                    sql = "UPDATE [dbo].[Calculation] SET [dayMultiplierSave] = [dayMultiplier]"


                    ' When both copies ran, a row with dayMultiplier 1.5 carries 1.5 in
                    ' dayMultiplier, dayMultiplierNeu and dayMultiplierSave.
                    _connection.ThreadSafeQueryCommand(sql, True)
                End If

                If Not DatabaseColumnExists("Calculation", "erstelltUserID") Then
                    ' NOT NULL with DEFAULT (0) fills existing rows with 0.
                    sql = "ALTER TABLE [dbo].[Calculation] ADD [erstelltUserID] [bigint] NOT NULL DEFAULT (0)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If

                If Not DatabaseColumnExists("Calculation", "erstelltAm") Then
                    ' Here erstelltAm is a nullable datetime, not the datetimeoffset used for the
                    ' same name on UserWorkDay and OrganisationalUnit.
                    sql = "ALTER TABLE [dbo].[Calculation] ADD [erstelltAm] [DateTime] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)

                    ' Each row takes its erstelltAm from the entryTimeStamp of its
                    ' CalendarEntry. A row with no matching entry gets NULL. The subquery must
                    ' yield at most one row per calendarEntryID, otherwise the UPDATE fails.
                    sql = "UPDATE Calculation SET Calculation.erstelltAm = (SELECT entryTimeStamp FROM CalendarEntry WHERE CalendarEntry.calendarEntryID = Calculation.calendarEntryID)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If

                If Not DatabaseColumnExists("Calculation", "geaendertUserID") Then
                    ' A nullable column added with DEFAULT (0) leaves existing rows NULL,
                    ' because the default fills existing rows only for NOT NULL columns or
                    ' WITH VALUES. Later inserts that omit the column get 0.
                    sql = "ALTER TABLE [dbo].[Calculation] ADD [geaendertUserID] [bigint] NULL DEFAULT (0)"

                    _connection.ThreadSafeQueryCommand(sql, True)
                End If

                If Not DatabaseColumnExists("Calculation", "geaendertAm") Then
                    sql = "ALTER TABLE [dbo].[Calculation] ADD [geaendertAm] [DateTime] NULL"

                    _connection.ThreadSafeQueryCommand(sql, True)
                    ' All existing rows get the time of this upgrade as geaendertAm.
                    sql = "UPDATE [dbo].[Calculation] SET [geaendertAm] = GETDATE()"

                    ' GETDATE is evaluated once for the whole UPDATE, so every existing row gets
                    ' the same server-local geaendertAm from this pass.
                    _connection.ThreadSafeQueryCommand(sql, True)
                End If
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle Calculation updaten (add 5 Spalten und copy aus dayMultiplier in dayMultiplierNeu) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            sql = ""
            ' SetCalculationNeu inserts one Calculation row from its eleven parameters, audit
            ' values included; nothing is defaulted inside. It names dayMultiplierNeu and the
            ' audit columns, so it depends on the Calculation step above having added them.
            If Not ExistStoredProcedure("SetCalculationNeu") Then
                ' @userID is declared before @calendarEntryID, while the column list starts with
                ' calendarEntryID, so a caller passing values by position must follow the
                ' parameter order. dayMultiplierSave is not in the column list, so rows inserted
                ' here get its DEFAULT 0 and not a copy of dayMultiplier.
                sql = "CREATE PROCEDURE [dbo].[SetCalculationNeu]
	@userID [bigint],
	@calendarEntryID [bigint],
	@calendarEntryTypeID  [int],
	@calendarEntryChangeTypeID varchar(20),
	@dayDate [datetime],
	@dayMultiplier [float],
	@dayMultiplierNeu [float],
    @erstelltUserID [bigint],
    @erstelltAm [datetime],
    @geaendertUserID [bigint],
    @geaendertAm [datetime]
AS
BEGIN
		INSERT INTO Calculation
		(calendarEntryID, userID, calendarEntryTypeID, calendarEntryChangeTypeID, dayDate, dayMultiplier, dayMultiplierNeu, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm)
		VALUES
		(@calendarEntryID, @userID, @calendarEntryTypeID, @calendarEntryChangeTypeID, @dayDate, @dayMultiplier, @dayMultiplierNeu, @erstelltUserID, @erstelltAm, @geaendertUserID, @geaendertAm)
END"
            Else
                ' Same text as the CREATE branch. The procedure only inserts; it returns no result
                ' set and no new id.
                sql = "ALTER PROCEDURE [dbo].[SetCalculationNeu]
	@userID [bigint],
	@calendarEntryID [bigint],
	@calendarEntryTypeID  [int],
	@calendarEntryChangeTypeID varchar(20),
	@dayDate [datetime],
	@dayMultiplier [float],
    @dayMultiplierNeu [float],
    @erstelltUserID [bigint],
    @erstelltAm [datetime],
    @geaendertUserID [bigint],
    @geaendertAm [datetime]
AS
BEGIN
		INSERT INTO Calculation
		(calendarEntryID, userID, calendarEntryTypeID, calendarEntryChangeTypeID, dayDate, dayMultiplier, dayMultiplierNeu, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm)
		VALUES
		(@calendarEntryID, @userID, @calendarEntryTypeID, @calendarEntryChangeTypeID, @dayDate, @dayMultiplier, @dayMultiplierNeu, @erstelltUserID, @erstelltAm, @geaendertUserID, @geaendertAm)
END"
            End If

            ' When the Calculation step did not add dayMultiplierNeu or the audit columns, the
            ' server rejects this definition over the unknown column names, and the failure is
            ' logged below.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'SetCalculationNeu' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            sql = ""
            ' Every row repeats the entry and type columns and the localized day-time label, and
            ' only the change columns differ. An entry with three displayed changes therefore
            ' comes back as three rows, oldest change first.
            If Not ExistStoredProcedure("GetCalendarEntryByIDNeu") Then
                ' GetCalendarEntryByIDNeu returns one row per CalendarEntryChange of the
                ' entry, oldest change first, skipping change types whose displayPriority is
                ' NULL. INSERT INTO @entryType EXEC GetCalendarEntryTypes works only while
                ' @entryType lists exactly the columns GetCalendarEntryTypes returns, in the
                ' same order and with compatible types. The same table variable is declared in
                ' every calendar entry procedure of this method, so a change to
                ' GetCalendarEntryTypes means changing all of them. The joins are inner joins:
                ' an entry whose type is not returned by GetCalendarEntryTypes, or that has no
                ' change row, yields nothing. For @lang 'de', 'gr' and 'ru' the localized
                ' label columns are read, and any other value falls back to the unsuffixed
                ' column.
                sql = "CREATE PROCEDURE [dbo].[GetCalendarEntryByIDNeu]
	@lang NVARCHAR(3),
	@calendarEntryID BIGINT
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @usr_cursor CURSOR
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang

	SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL)
		AND CalendarEntry.calendarEntryID = @calendarEntryID
		ORDER BY CalendarEntry.calendarEntryID, CalendarEntryChange.changeDateTime ASC
END"

            Else
                ' Same body as the CREATE branch; both must change together.
                sql = "ALTER PROCEDURE [dbo].[GetCalendarEntryByIDNeu]
	@lang NVARCHAR(3),
	@calendarEntryID BIGINT
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @usr_cursor CURSOR
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang

	SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL)
		AND CalendarEntry.calendarEntryID = @calendarEntryID
		ORDER BY CalendarEntry.calendarEntryID, CalendarEntryChange.changeDateTime ASC
END"
            End If

            ' Either text is sent alone. A procedure named in an EXEC may be missing when this one
            ' is created, because the server resolves it only when the EXEC runs.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'GetCalendarEntryByIDNeu' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            sql = ""
            ' An id of 0 is forced to 'CREATE' first, so a call with id 0 and type 'VIEW' still
            ' inserts an entry, and only non-zero ids can take the 'VIEW' path. A non-zero id that
            ' matches no CalendarEntry row updates nothing, yet a change row is still written with
            ' that id. When the type's dayValue is NULL, the charge becomes NULL, and NULL times
            ' -1 stays NULL.
            If Not ExistStoredProcedure("SetCalendarEntryNeu") Then
                ' SetCalendarEntryNeu writes one calendar entry and always appends one
                ' CalendarEntryChange row stamped with the same @stamp as the entry's
                ' entryTimeStamp. An @calendarEntryID of 0 forces the change type to 'CREATE'
                ' and inserts, taking the new id from SCOPE_IDENTITY. For a non-zero id, a
                ' change type of 'VIEW' leaves CalendarEntry untouched and only records the
                ' change row; any other type updates the entry. A @deputyID of 0 is stored as
                ' NULL, and a NULL @calendarEntryDayTimeID becomes 'ALL_DAY'.
                ' leaveChargeInDays is taken from CalendarEntryType.dayValue and negated when
                ' isAbsence is 1. For example, a type with dayValue 0.5 stores -0.5 if
                ' isAbsence is 1 and 0.5 if it is 0. When the type id matches no row, the
                ' SELECT assigns nothing and the charge stays 0.
                sql = "CREATE PROCEDURE [dbo].[SetCalendarEntryNeu]
	@calendarEntryID BIGINT OUT,
	@userID BIGINT,
	@entryStart DATETIME,
	@entryEnd DATETIME,
	@caption NVARCHAR(255),
	@calendarEntryTypeID INT,
	@visible BIT = 1,
	@changerUserID BIGINT,
	@calendarEntryChangeTypeID VARCHAR(20),
	@deputyID BIGINT = 0,
	@calendarEntryDayTimeID VARCHAR(10),
	@overTimeMinutes INT = 0,
	@comment NTEXT = NULL,
	@approveCount INT = 0,
    @StartNachmittag INT = 0,
    @EndVormittag INT = 0
AS
BEGIN
	
	DECLARE @stamp DATETIME
	SET @stamp = CURRENT_TIMESTAMP

	DECLARE @leaveChangeInDays FLOAT
	DECLARE @isAbsence BIT
	SET @leaveChangeInDays = 0
	SET @isAbsence = 0
	
	IF @calendarEntryID = 0
	BEGIN
		SET @calendarEntryChangeTypeID = 'CREATE' 
	END
	
	IF @deputyID = 0
	BEGIN
		SET @deputyID = NULL
	END
	
	IF @calendarEntryDayTimeID IS NULL
	BEGIN
		SET @calendarEntryDayTimeID = 'ALL_DAY'
	END

	SELECT @isAbsence = isAbsence, @leaveChangeInDays = dayValue
	FROM CalendarEntryType
	WHERE calendarEntryTypeID = @calendarEntryTypeID

	IF @isAbsence = 1
	BEGIN
		SET @leaveChangeInDays = @leaveChangeInDays * (-1)
	END
	
	IF @calendarEntryID = 0 AND @calendarEntryChangeTypeID != 'VIEW'
		BEGIN
			INSERT INTO CalendarEntry
			(userID, entryStart, entryEnd, entryTimeStamp,
			caption, calendarEntryTypeID, visible, deputyID, calendarEntryDayTimeID, leaveChargeInDays, overTimeMinutes, comment, approveCount, StartNachmittag, EndVormittag)
			VALUES
			(@userID, @entryStart, @entryEnd, @stamp,
			@caption, @calendarEntryTypeID, @visible, @deputyID, @calendarEntryDayTimeID, @leaveChangeInDays, @overTimeMinutes, @comment, @approveCount, @StartNachmittag, @EndVormittag)
			
			SET @calendarEntryID = SCOPE_IDENTITY()
		END
	ELSE IF @calendarEntryChangeTypeID != 'VIEW'
		BEGIN
			UPDATE CalendarEntry SET
			userID = @userID,
			entryStart = @entryStart,
			entryEnd = @entryEnd,
			caption = @caption,
			calendarEntryTypeID = @calendarEntryTypeID,
			visible = @visible,
			deputyID = @deputyID,
			calendarEntryDayTimeID = @calendarEntryDayTimeID,
			leaveChargeInDays = @leaveChangeInDays,
			overTimeMinutes = @overTimeMinutes,
			comment = @comment,
			approveCount = @approveCount,
            StartNachmittag = @StartNachmittag,
            EndVormittag = @EndVormittag
			WHERE calendarEntryID = @calendarEntryID
		END
		
	INSERT INTO CalendarEntryChange
	(changerUserID, calendarEntryID, changeDateTime, calendarEntryChangeTypeID)
	VALUES
	(@changerUserID, @calendarEntryID, @stamp, @calendarEntryChangeTypeID)
	
	SELECT @calendarEntryID AS calendarEntryID, @leaveChangeInDays AS leaveChargeInDays
END"
            Else
                ' Kept in step with the CREATE text above. The UPDATE writes every column from
                ' the parameters, so parameters left at their defaults still overwrite stored
                ' values. An omitted @comment clears the comment and an omitted @deputyID
                ' clears the deputy. @approveCount, @overTimeMinutes, @StartNachmittag and
                ' @EndVormittag fall back to 0. The id is returned through the OUT parameter
                ' and in the final result row, together with the computed leaveChargeInDays.
                sql = "ALTER PROCEDURE [dbo].[SetCalendarEntryNeu]
	@calendarEntryID BIGINT OUT,
	@userID BIGINT,
	@entryStart DATETIME,
	@entryEnd DATETIME,
	@caption NVARCHAR(255),
	@calendarEntryTypeID INT,
	@visible BIT = 1,
	@changerUserID BIGINT,
	@calendarEntryChangeTypeID VARCHAR(20),
	@deputyID BIGINT = 0,
	@calendarEntryDayTimeID VARCHAR(10),
	@overTimeMinutes INT = 0,
	@comment NTEXT = NULL,
	@approveCount INT = 0,
    @StartNachmittag INT = 0,
    @EndVormittag INT = 0
AS
BEGIN
	
	DECLARE @stamp DATETIME
	SET @stamp = CURRENT_TIMESTAMP

	DECLARE @leaveChangeInDays FLOAT
	DECLARE @isAbsence BIT
	SET @leaveChangeInDays = 0
	SET @isAbsence = 0
	
	IF @calendarEntryID = 0
	BEGIN
		SET @calendarEntryChangeTypeID = 'CREATE' 
	END
	
	IF @deputyID = 0
	BEGIN
		SET @deputyID = NULL
	END
	
	IF @calendarEntryDayTimeID IS NULL
	BEGIN
		SET @calendarEntryDayTimeID = 'ALL_DAY'
	END

	SELECT @isAbsence = isAbsence, @leaveChangeInDays = dayValue
	FROM CalendarEntryType
	WHERE calendarEntryTypeID = @calendarEntryTypeID

	IF @isAbsence = 1
	BEGIN
		SET @leaveChangeInDays = @leaveChangeInDays * (-1)
	END
	
	IF @calendarEntryID = 0 AND @calendarEntryChangeTypeID != 'VIEW'
		BEGIN
			INSERT INTO CalendarEntry
			(userID, entryStart, entryEnd, entryTimeStamp,
			caption, calendarEntryTypeID, visible, deputyID, calendarEntryDayTimeID, leaveChargeInDays, overTimeMinutes, comment, approveCount, StartNachmittag, EndVormittag)
			VALUES
			(@userID, @entryStart, @entryEnd, @stamp,
			@caption, @calendarEntryTypeID, @visible, @deputyID, @calendarEntryDayTimeID, @leaveChangeInDays, @overTimeMinutes, @comment, @approveCount, @StartNachmittag, @EndVormittag)
			
			SET @calendarEntryID = SCOPE_IDENTITY()
		END
	ELSE IF @calendarEntryChangeTypeID != 'VIEW'
		BEGIN
			UPDATE CalendarEntry SET
			userID = @userID,
			entryStart = @entryStart,
			entryEnd = @entryEnd,
			caption = @caption,
			calendarEntryTypeID = @calendarEntryTypeID,
			visible = @visible,
			deputyID = @deputyID,
			calendarEntryDayTimeID = @calendarEntryDayTimeID,
			leaveChargeInDays = @leaveChangeInDays,
			overTimeMinutes = @overTimeMinutes,
			comment = @comment,
			approveCount = @approveCount,
            StartNachmittag = @StartNachmittag,
            EndVormittag = @EndVormittag
			WHERE calendarEntryID = @calendarEntryID
		END
		
	INSERT INTO CalendarEntryChange
	(changerUserID, calendarEntryID, changeDateTime, calendarEntryChangeTypeID)
	VALUES
	(@changerUserID, @calendarEntryID, @stamp, @calendarEntryChangeTypeID)
	
	SELECT @calendarEntryID AS calendarEntryID, @leaveChangeInDays AS leaveChargeInDays
END"
            End If

            ' @stamp is read once from CURRENT_TIMESTAMP. On an insert, entryTimeStamp equals the
            ' change row's changeDateTime. The UPDATE leaves entryTimeStamp out of its SET list,
            ' so it keeps the creation time while each new change row gets the current time.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'SetCalendarEntryNeu' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            sql = ""
            ' Neither branch tests ce.visible, so entries of types with visible 0 are returned as
            ' long as the entry's own visible flag is 1. For a range from the 10th to the 20th, an
            ' entry from the 18th to the 28th matches through its start, and one from the 1st to
            ' the 9th matches none of the three tests.
            If Not ExistStoredProcedure("GetCalendarEntriesByTypeListNeu") Then
                ' @calendarEntryTypeIDs is a ';'-separated list of type ids, for example '3;7'
                ' for types 3 and 7. Each item passes through CONVERT(BIGINT) and is stored in
                ' an INT column, so a non-numeric item or one beyond the INT range raises an
                ' error. NULL is turned into '', and '' selects the second branch, which
                ' returns entries of all types. In both branches an entry appears once per
                ' change row carrying its latest changeDateTime among displayed change types,
                ' so two changes sharing that timestamp give two rows. The three date
                ' conditions select every entry overlapping [@startDate, @endDate], bounds
                ' included. There are no default dates here: NULL dates make every date
                ' condition unknown, and the result is empty.
                sql = "CREATE PROCEDURE [dbo].[GetCalendarEntriesByTypeListNeu]
	@lang NVARCHAR(3),
	@calendarEntryTypeIDs NVARCHAR(MAX),
	@startDate DATETIME,
	@endDate DATETIME
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @entryType_cursor CURSOR
	
	DECLARE @tempEntryTypeID TABLE
	(
		calendarEntryTypeID INT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	IF @calendarEntryTypeIDs IS NULL
		SET @calendarEntryTypeIDs = ''
	
	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @entryType_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@calendarEntryTypeIDs, ';')
	
	OPEN @entryType_cursor
	
	FETCH NEXT FROM @entryType_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempEntryTypeID (calendarEntryTypeID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @entryType_cursor
		INTO @value
	END
	
	CLOSE @entryType_cursor
	DEALLOCATE @entryType_cursor
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang
	
	IF @calendarEntryTypeIDs != ''
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
	    ce.approvalRequired,
       	ce.ignoreVisibleALTA,
	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
        CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
    FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE CalendarEntry.calendarEntryTypeID IN
		(SELECT calendarEntryTypeID FROM @tempEntryTypeID)
		AND CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
	ELSE
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
        CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
        FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE
		CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
END"
            Else
                ' Same body as the CREATE branch above; a change to either select must go into
                ' both.
                sql = "ALTER PROCEDURE [dbo].[GetCalendarEntriesByTypeListNeu]
	@lang NVARCHAR(3),
	@calendarEntryTypeIDs NVARCHAR(MAX),
	@startDate DATETIME,
	@endDate DATETIME
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @entryType_cursor CURSOR
	
	DECLARE @tempEntryTypeID TABLE
	(
		calendarEntryTypeID INT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	IF @calendarEntryTypeIDs IS NULL
		SET @calendarEntryTypeIDs = ''
	
	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @entryType_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@calendarEntryTypeIDs, ';')
	
	OPEN @entryType_cursor
	
	FETCH NEXT FROM @entryType_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempEntryTypeID (calendarEntryTypeID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @entryType_cursor
		INTO @value
	END
	
	CLOSE @entryType_cursor
	DEALLOCATE @entryType_cursor
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang
	
	IF @calendarEntryTypeIDs != ''
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
	    ce.approvalRequired,
   	    ce.ignoreVisibleALTA,
	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
        CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
 		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE CalendarEntry.calendarEntryTypeID IN
		(SELECT calendarEntryTypeID FROM @tempEntryTypeID)
		AND CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
	ELSE
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
        CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE
		CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
END"
            End If
            ' The split loop runs before GetCalendarEntryTypes is called, so a non-numeric type id
            ' stops the procedure before any type lookup.
            _connection.ThreadSafeQueryCommand(sql, True)

        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'GetCalendarEntriesByTypeListNeu' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            sql = ""
            ' The default year comes from YEAR(CURRENT_TIMESTAMP) on the server, so a call without
            ' dates near New Year uses the server's year, not the caller's. The
            ' 'yyyy-mm-ddThh:mi:ss' strings convert to DATETIME the same way under every language
            ' and date-format setting.
            If Not ExistStoredProcedure("GetCalendarEntriesOfDeputiesNeu") Then
                ' GetCalendarEntriesOfDeputiesNeu selects entries by deputyID, so entries
                ' whose deputyID is NULL never match. @deputyIDs is a ';'-separated list of
                ' user ids converted with CONVERT(BIGINT), so a non-numeric item raises an
                ' error. Missing dates default to the current year, built as
                ' '<year>-01-01T00:00:00' and '<year>-12-31T00:00:00'. The end bound is
                ' midnight at the start of the last day. An entry lying entirely within that
                ' last day after midnight therefore matches none of the three date conditions
                ' and is left out. @getInvisible = 1, the default, ignores the type's visible
                ' flag. Any other value, NULL included, also requires ce.visible = 1.
                sql = "CREATE PROCEDURE [dbo].[GetCalendarEntriesOfDeputiesNeu]
	@lang NVARCHAR(3),
	@deputyIDs NVARCHAR(MAX),
	@startDate DATETIME = NULL,
	@endDate DATETIME = NULL,
	@getInvisible BIT = 1
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @usr_cursor CURSOR
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	IF @deputyIDs IS NULL
		SET @deputyIDs = ''

	IF @startDate IS NULL
		SET @startDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-01-01T00:00:00'

	IF @endDate IS NULL
		SET @endDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-12-31T00:00:00'
	
	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @usr_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@deputyIDs, ';')
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempUserID (userID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @usr_cursor
		INTO @value
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang
	
	IF @getInvisible = 1
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE CalendarEntry.deputyID IN
		(SELECT userID FROM @tempUserID)
		AND CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
	ELSE
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE CalendarEntry.deputyID IN
		(SELECT userID FROM @tempUserID)
		AND CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND ce.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
END"
            Else
                ' Same body as the CREATE branch above, including the differing visibility
                ' filter of the ELSE select.
                sql = "ALTER PROCEDURE [dbo].[GetCalendarEntriesOfDeputiesNeu]
	@lang NVARCHAR(3),
	@deputyIDs NVARCHAR(MAX),
	@startDate DATETIME = NULL,
	@endDate DATETIME = NULL,
	@getInvisible BIT = 1
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @usr_cursor CURSOR
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	IF @deputyIDs IS NULL
		SET @deputyIDs = ''

	IF @startDate IS NULL
		SET @startDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-01-01T00:00:00'

	IF @endDate IS NULL
		SET @endDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-12-31T00:00:00'
	
	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @usr_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@deputyIDs, ';')
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempUserID (userID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @usr_cursor
		INTO @value
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang
	
	IF @getInvisible = 1
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE CalendarEntry.deputyID IN
		(SELECT userID FROM @tempUserID)
		AND CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
	ELSE
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
		ce.calendarEntryType,
		ce.calendarEntryClassID,
		ce.calendarEntryClass,
		ce.backColor,
		ce.foreColor,
		ce.dayValue,
		ce.hourValue,
		ce.isCustom,
		ce.chargeValue,
		ce.visible,
		ce.doExchangeEntry,
		ce.fullAssistantRights,
		ce.outOfOfficeEmail,
		ce.planMode,
		ce.isAbsence,
		ce.multipleApproval,
		ce.calendarEntryCollisionTypeID,
		ce.calendarEntryCollision,
		ce.calendarEntryDayTypeID,
		ce.calendarEntryDayType,
		ce.visibleInApp,
		ce.shortName,
		ce.sendEmail,
        ce.requestMode,
   	    ce.approvalRequired,
  	    ce.ignoreVisibleALTA,
  	    ce.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END, overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
		WHEN 'de' THEN CalendarEntryChangeType.calendarEntryChangeType_DE
		WHEN 'gr' THEN CalendarEntryChangeType.calendarEntryChangeType_GR
		WHEN 'ru' THEN CalendarEntryChangeType.calendarEntryChangeType_RU
		ELSE CalendarEntryChangeType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
		CalendarEntry.serialCalendarEntryID,
		CalendarEntry.valid,
		CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
		JOIN @entryType AS ce ON CalendarEntry.calendarEntryTypeID = ce.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
		JOIN CalendarEntryChangeType ON CalendarEntryChange.calendarEntryChangeTypeID = CalendarEntryChangeType.calendarEntryChangeTypeID
		WHERE CalendarEntry.deputyID IN
		(SELECT userID FROM @tempUserID)
		AND CalendarEntryChange.changeDateTime IN
		(SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
		AND CalendarEntry.visible = '1' AND ce.visible = '1' AND
		((CalendarEntry.entryStart BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryEnd BETWEEN @startDate AND @endDate) OR (CalendarEntry.entryStart <= @startDate AND CalendarEntry.entryEnd >= @endDate))
		ORDER BY CalendarEntry.entryStart ASC
END"
            End If

            ' Both branches keep the MAX(changeDateTime) test. When two displayed changes of one
            ' entry share the latest timestamp, the entry appears twice here as well.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'GetCalendarEntriesOfDeputiesNeu' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            sql = ""
            ' In the type visibility test, AND binds before OR, so it reads ((@getInvisible not
            ' NULL and = 1) or eType.visible = '1'). With 1 the OR is already true, and with 0 or
            ' NULL the row needs eType.visible = 1.
            If Not ExistStoredProcedure("GetCalendarEntriesOfUsersNeu") Then
                ' GetCalendarEntriesOfUsersNeu returns, for each visible entry of the listed
                ' users, only the latest change row with a displayed change type. @userIDs is
                ' a ';'-separated list, and each item goes through CONVERT(BIGINT), so a
                ' non-numeric item stops the procedure with an error. The overlap test
                ' entryStart <= @endDate AND entryEnd >= @startDate selects the same entries
                ' as the three-part BETWEEN test of the other procedures whenever entryStart
                ' <= entryEnd. For example, an entry from the 5th to the 25th matches a range
                ' from the 10th to the 20th. An entry ending exactly at @startDate still
                ' matches, because both bounds are inclusive. @getInvisible defaults to 0 here
                ' but to 1 in GetCalendarEntriesOfDeputiesNeu. With 0 or NULL, only entry
                ' types with visible = 1 are returned; with 1, the type's visibility is
                ' ignored. The entry's own visible flag must be 1 in every case.
                sql = "CREATE PROCEDURE [dbo].[GetCalendarEntriesOfUsersNeu]
	@lang NVARCHAR(3),
	@userIDs NVARCHAR(MAX),
	@startDate DATETIME = NULL,
	@endDate DATETIME = NULL,
	@getInvisible BIT = 0
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @usr_cursor CURSOR
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	IF @userIDs IS NULL
		SET @userIDs = ''

	IF @startDate IS NULL
		SET @startDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-01-01T00:00:00'

	IF @endDate IS NULL
		SET @endDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-12-31T00:00:00'
	
	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @usr_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@userIDs, ';')
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempUserID (userID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @usr_cursor
		INTO @value
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang
	
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
	    eType.calendarEntryType,
	    eType.calendarEntryClassID,
	    eType.calendarEntryClass,
	    eType.backColor,
	    eType.foreColor,
	    eType.dayValue,
	    eType.hourValue,
	    eType.isCustom,
	    eType.chargeValue,
	    eType.visible,
	    eType.doExchangeEntry,
	    eType.fullAssistantRights,
	    eType.outOfOfficeEmail,
	    eType.planMode,
	    eType.isAbsence,
	    eType.multipleApproval,
	    eType.calendarEntryCollisionTypeID,
	    eType.calendarEntryCollision,
	    eType.calendarEntryDayTypeID,
	    eType.calendarEntryDayType,
	    eType.visibleInApp,
	    eType.shortName,
	    eType.sendEmail,
        eType.requestMode,
	    eType.approvalRequired,
	    eType.ignoreVisibleALTA,
	    eType.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END,
	overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
	WHEN 'de' THEN cType.calendarEntryChangeType_DE
	WHEN 'gr' THEN cType.calendarEntryChangeType_GR
	WHEN 'ru' THEN cType.calendarEntryChangeType_RU
	ELSE cType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
	CalendarEntry.serialCalendarEntryID,
	CalendarEntry.valid,
	CalendarEntry.useDays,
    CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
	JOIN @entryType AS eType ON CalendarEntry.calendarEntryTypeID = eType.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
	JOIN CalendarEntryChangeType AS cType ON CalendarEntryChange.calendarEntryChangeTypeID = cType.calendarEntryChangeTypeID
	WHERE CalendarEntry.userID IN (SELECT userID FROM @tempUserID)
	AND CalendarEntryChange.changeDateTime IN (SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
	AND CalendarEntry.visible = '1' AND ((NOT @getInvisible IS NULL) AND @getInvisible = 1 OR eType.visible = '1') AND
	(CalendarEntry.entryStart <= @endDate AND CalendarEntry.entryEnd >= @startDate)
		ORDER BY CalendarEntry.entryStart ASC
END"
            Else
                ' Same body as the CREATE branch above, kept in step with it.
                sql = "ALTER PROCEDURE [dbo].[GetCalendarEntriesOfUsersNeu]
	@lang NVARCHAR(3),
	@userIDs NVARCHAR(MAX),
	@startDate DATETIME = NULL,
	@endDate DATETIME = NULL,
	@getInvisible BIT = 0
AS
BEGIN
	DECLARE @value NVARCHAR(MAX)
	DECLARE @usr_cursor CURSOR
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @entryType TABLE
	(
		calendarEntryTypeID INT,
		calendarEntryType VARCHAR(100),
		calendarEntryClassID VARCHAR(20),
		calendarEntryClass NVARCHAR(100),
		calendarEntryCollisionTypeID VARCHAR(10),
		calendarEntryCollision NVARCHAR(20),
		isAbsence BIT,
		visible BIT,
		planMode BIT,
		multipleApproval BIT,
		fullAssistantRights BIT,
		outOfOfficeEmail BIT,
		doExchangeEntry BIT,
		chargeValue FLOAT,
		foreColor INT,
		backColor INT,
		calendarEntryDayTypeID VARCHAR(10),
		calendarEntryDayType NVARCHAR(50),
		dayValue FLOAT,
		hourValue FLOAT,
		isCustom BIT,
		visibleInApp BIT,
		shortName NVARCHAR(2),
		sendEmail BIT,
		requestMode bit,
		approvalRequired bit,
		ignoreVisibleALTA bit,
		sortingNumber int
	)
	
	IF @userIDs IS NULL
		SET @userIDs = ''

	IF @startDate IS NULL
		SET @startDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-01-01T00:00:00'

	IF @endDate IS NULL
		SET @endDate = CAST(YEAR(CURRENT_TIMESTAMP) AS VARCHAR(4)) + '-12-31T00:00:00'
	
	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @usr_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@userIDs, ';')
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempUserID (userID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @usr_cursor
		INTO @value
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	
	INSERT INTO @entryType
	EXEC GetCalendarEntryTypes @lang
	
		SELECT CalendarEntry.calendarEntryID, CalendarEntry.userID, CalendarEntry.deputyID,
		CalendarEntry.entryStart, CalendarEntry.entryEnd,
		CalendarEntry.entryTimeStamp, CalendarEntry.caption,
		CalendarEntry.[enabled],
		CalendarEntry.calendarEntryTypeID,
	    eType.calendarEntryType,
	    eType.calendarEntryClassID,
	    eType.calendarEntryClass,
	    eType.backColor,
	    eType.foreColor,
	    eType.dayValue,
	    eType.hourValue,
	    eType.isCustom,
	    eType.chargeValue,
	    eType.visible,
	    eType.doExchangeEntry,
	    eType.fullAssistantRights,
	    eType.outOfOfficeEmail,
	    eType.planMode,
	    eType.isAbsence,
	    eType.multipleApproval,
	    eType.calendarEntryCollisionTypeID,
	    eType.calendarEntryCollision,
	    eType.calendarEntryDayTypeID,
	    eType.calendarEntryDayType,
	    eType.visibleInApp,
	    eType.shortName,
	    eType.sendEmail,
        eType.requestMode,
	    eType.approvalRequired,
	    eType.ignoreVisibleALTA,
	    eType.sortingNumber,
		CalendarEntry.calendarEntryDayTimeID,
		CalendarEntry.approveCount,
		'calendarEntryDayTime' = CASE @lang
		WHEN 'de' THEN CalendarEntryDayTime.calendarEntryDayTime_DE
		WHEN 'gr' THEN CalendarEntryDayTime.calendarEntryDayTime_GR
		WHEN 'ru' THEN CalendarEntryDayTime.calendarEntryDayTime_RU
		ELSE CalendarEntryDayTime.calendarEntryDayTime
		END,
	overTimeMinutes,
		CalendarEntryChange.changerUserID, CalendarEntryChange.changeDateTime, CalendarEntryChange.calendarEntryChangeTypeID,
		'calendarEntryChangeType' = CASE @lang
	WHEN 'de' THEN cType.calendarEntryChangeType_DE
	WHEN 'gr' THEN cType.calendarEntryChangeType_GR
	WHEN 'ru' THEN cType.calendarEntryChangeType_RU
	ELSE cType.calendarEntryChangeType
		END,
		CalendarEntry.comment,
		CalendarEntry.leaveChargeInDays,
		CalendarEntry.overTimeMinutes,
		CalendarEntry.calculatedChargeInDays,
	    CalendarEntry.serialCalendarEntryID,
	    CalendarEntry.valid,
	    CalendarEntry.useDays,
        CalendarEntry.subtractedFromZE,
        CalendarEntry.StartNachmittag,
        CalendarEntry.EndVormittag
		FROM CalendarEntry
	JOIN @entryType AS eType ON CalendarEntry.calendarEntryTypeID = eType.calendarEntryTypeID
		JOIN CalendarEntryDayTime ON CalendarEntry.calendarEntryDayTimeID = CalendarEntryDayTime.calendarEntryDayTimeID
		JOIN CalendarEntryChange ON CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
	JOIN CalendarEntryChangeType AS cType ON CalendarEntryChange.calendarEntryChangeTypeID = cType.calendarEntryChangeTypeID
	WHERE CalendarEntry.userID IN (SELECT userID FROM @tempUserID)
	AND CalendarEntryChange.changeDateTime IN (SELECT MAX(CalendarEntryChange.changeDateTime) FROM CalendarEntryChange
		WHERE CalendarEntryChange.calendarEntryID = CalendarEntry.calendarEntryID
		AND NOT CalendarEntryChange.calendarEntryChangeTypeID IN (SELECT CalendarEntryChangeType.calendarEntryChangeTypeID FROM CalendarEntryChangeType WHERE calendarEntryChangeType.displayPriority IS NULL))
	AND CalendarEntry.visible = '1' AND ((NOT @getInvisible IS NULL) AND @getInvisible = 1 OR eType.visible = '1') AND
	(CalendarEntry.entryStart <= @endDate AND CalendarEntry.entryEnd >= @startDate)
		ORDER BY CalendarEntry.entryStart ASC
END"
            End If

            ' The same MAX(changeDateTime) test as in the other list procedures applies, so two
            ' displayed changes with the same latest timestamp return the entry twice.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'GetCalendarEntriesOfUsersNeu' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            ' No foreign key is declared on TimeLog, so kontextID and kontextTypID are not
            ' checked against any table. content defaults to ''.
            If Not DatabaseTableExists("TimeLog") Then
                ' The inline PRIMARY KEY has no name, so the server names the constraint. Text
                ' longer than 4000 characters does not fit content, and such an insert fails with
                ' a truncation error.
                sql = "CREATE TABLE [dbo].[TimeLog] ([id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL,[kontextID] [bigint] NOT NULL,[kontextTypID] [bigint] NOT NULL,[kategorieID] [int] NOT NULL,[content] [nvarchar](4000) NOT NULL DEFAULT (''),[erstelltUserID] [bigint] NULL,[erstelltAm] [DateTime] NULL )"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Update UM-DB [neue Log-Tabelle] (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            ' These two steps replace the UserWorkDay primary key with one on the id column
            ' added above. A table has only one primary key, so the old one must be dropped
            ' first. Both run only when EvroLor.Utils.Data.DAL.Contect.TableHasRows returns
            ' False for the query on UserWorkDay. Both catch only SqlException, so any other
            ' exception type leaves Version1 and skips all later steps. The DROP names
            ' PK_UserWorkDay, while the key added next gets a name chosen by the server. On a
            ' later run against an empty table, this DROP and the following ADD both raise an
            ' SqlException, which is logged.
            If DatabaseTableExists("UserWorkDay") AndAlso EvroLor.Utils.Data.DAL.Contect.TableHasRows("SELECT TOP 1 userID FROM [UserWorkDay]") = False Then
                sql = "ALTER TABLE [dbo].[UserWorkDay] DROP CONSTRAINT [PK_UserWorkDay]"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If

        Catch ex As SqlException
            Dim msg = $"UserWorkDay PRIMARY-KEY (mit zwei Spalten) löschen (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            ' Only an SqlException reaches this Catch. Whether or not the drop succeeded, the ADD
            ' PRIMARY KEY step below is still attempted.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            If DatabaseTableExists("UserWorkDay") AndAlso EvroLor.Utils.Data.DAL.Contect.TableHasRows("SELECT TOP 1 userID FROM [UserWorkDay]") = False Then
                ' ADD PRIMARY KEY without a constraint name lets the server pick the name, so
                ' the named DROP above does not match this key. It needs the id column from
                ' the UserWorkDay step; if that column is missing, this step fails and is
                ' logged.
                sql = "ALTER TABLE [UserWorkDay] ADD PRIMARY KEY (id)"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As SqlException
            Dim msg = $"UserWorkDay - Neuen PRIMARY-KEY mit eine Spalte (id) erstellen (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            ' Abwesenheitsausschluss is filled in the same branch that creates it. Seeding
            ' therefore happens only on the pass that creates the table; on later runs nothing
            ' is copied. geloescht is NOT NULL without a default, so every insert must supply
            ' it, and the seed writes 0. For each user from GetUserList, GetExclusionUser
            ' yields an id, and only an id above 0 produces a row.
            If Not DatabaseTableExists("Abwesenheitsausschluss") Then
                ' Nothing in this table prevents two rows with the same userID and exclusionID,
                ' and no foreign key ties either column to User.
                sql = "CREATE TABLE [dbo].[Abwesenheitsausschluss] ([id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL,[userID] [bigint] NOT NULL,[exclusionID] [bigint] NOT NULL,[geloescht] [bit] NOT NULL,[erstelltUserID] [bigint] NULL,[erstelltAm] [DateTime] NULL,[geaendertUserID] [bigint] NULL,[geaendertAm] [DateTime] NULL )"

                ' If this CREATE fails, the exception leaves the Try before any user is read. The
                ' table is still missing, so the next run tries both the CREATE and the seed
                ' again.
                _connection.ThreadSafeQueryCommand(sql, True)

                Dim lstUser As List(Of AbsenceUser)
                ' If GetUserList returns Nothing, the For Each below throws and the outer Catch
                ' logs it. The table now exists, so later runs never seed it.
                lstUser = GetUserList(2, 1)

                For Each User As AbsenceUser In lstUser
                    ' exclUserID is a ULong, so the > 0 test below rejects only 0.
                    Dim exclUserID As ULong = GetExclusionUser(User.ID)

                    If exclUserID > 0 Then
                        ' Each inserted row uses its own SqlConnection built from
                        ' _connection.ConnectionString, closed in Finally. Open is called
                        ' before the inner Try, so a failed Open ends the whole loop through
                        ' the outer Catch.
                        Dim dbConnect As New SqlConnection(_connection.ConnectionString)
                        Dim dbcmd As SqlCommand

                        dbConnect.Open()
                        Try
                            dbcmd = New SqlCommand

                            dbcmd.Connection = dbConnect

                            sql = "INSERT INTO Abwesenheitsausschluss (userID, exclusionID, geloescht, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) " &
                                  "VALUES ( @USR_ID, @EXCL_ID, 0, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)"

                            dbcmd.CommandText = sql
                            dbcmd.Parameters.Clear()
                            ' Both ids go in as BigInt parameters, matching the bigint userID and
                            ' exclusionID columns.
                            dbcmd.Parameters.Add("@USR_ID", SqlDbType.BigInt).Value = User.ID
                            dbcmd.Parameters.Add("@EXCL_ID", SqlDbType.BigInt).Value = exclUserID

                            ' The INSERT names @ERSTELLT_USER_ID, @ERSTELLT_DATUM,
                            ' @GEAENDERT_USER_ID and @GEAENDERT_DATUM. Nothing else here adds
                            ' them, so AddTrackingDataInsert must, or ExecuteNonQuery fails.
                            AddTrackingDataInsert(dbcmd)

                            ' Each row is a separate statement on its own connection. Rows already
                            ' inserted for earlier users stay when a later insert fails.
                            dbcmd.ExecuteNonQuery()
                        Catch ex As Exception
                            ' A failed insert for one user is logged, and the loop goes on
                            ' with the next user.
                            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
                            ' Exit Try passes through Finally, so the connection is closed before
                            ' the loop takes the next user.
                            Exit Try
                        Finally
                            ' Close runs after every attempt, successful or not, so a failed
                            ' insert does not leave its connection open.
                            dbConnect.Close()
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Dim msg = $"Update UM-DB [neue Log-Tabelle] (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        ' neue Spalte UserWorkDay - HistArbeitszeitDef
        Try
            ' Existing rows get HistArbeitszeitDef = 0, so they stay visible to the three
            ' procedures below, which all filter on 0.
            If DatabaseTableExists("UserWorkDay") AndAlso Not DatabaseColumnExists("UserWorkDay", "HistArbeitszeitDef") Then
                ' SetUserWorkDay below writes 0 explicitly, and no statement in Version1 sets
                ' HistArbeitszeitDef to 1.
                sql = "ALTER TABLE [dbo].[UserWorkDay] ADD [HistArbeitszeitDef] [bit] NOT NULL DEFAULT (0)"
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für UserWorkDay (add ein Spalten) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        ' Ändere gespeicherte Prozeduren (gleiche Änderung wie DAL.UserWorkDay)
        '          - DeleteUserWorkDays
        '          - SetUserWorkDay
        '          - GetUserWorkDays
        Try
            ' This is an ALTER only, so DeleteUserWorkDays must already exist, otherwise this
            ' step fails and is logged. Deletion is soft: rows get geloescht = 1 and a new
            ' geaendertAm. Rows with HistArbeitszeitDef = 1 are left as they are.
            sql = "ALTER PROCEDURE [dbo].[DeleteUserWorkDays]
	@userID BIGINT
AS
BEGIN
	UPDATE UserWorkDay SET geloescht = 1, geaendertAm = GETDATE()
	WHERE userID = @userID AND [HistArbeitszeitDef] = 0 
END"
            ' The WHERE does not test geloescht. A second call for the same user therefore
            ' rewrites geaendertAm on rows it already deleted. aktiv is left unchanged.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'DeleteUserWorkDays' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            ' SetUserWorkDay updates workTime when a live, non-historical row exists for the
            ' user and weekday, and otherwise inserts one. The INSERT names five columns. id,
            ' geloescht, aktiv and prozentual come from the identity and the defaults added
            ' above: 0, 1 and 100. This is an ALTER only, so the procedure must already exist.
            sql = "ALTER PROCEDURE [dbo].[SetUserWorkDay]
	@userID BIGINT, 
	@weekDay TINYINT,
	@workTime INT
AS
BEGIN
	IF EXISTS (SELECT * FROM UserWorkDay
	WHERE userID = @userID AND [weekDayID] = @weekDay AND geloescht = 0 AND [HistArbeitszeitDef] = 0)
		UPDATE UserWorkDay SET workTime = @workTime, geaendertAm = GETDATE()
		WHERE userID = @userID AND [weekDayID] = @weekDay AND [HistArbeitszeitDef] = 0
	ELSE
		INSERT INTO UserWorkDay (userID, [weekDayID], workTime, geaendertAm, HistArbeitszeitDef)
		VALUES (@userID, @weekDay, @workTime, GETDATE(), 0)
END"

            ' @weekDay is TINYINT, so a value above 255 is rejected when the procedure is called.
            ' A row inserted here takes geloescht 0 and aktiv 1 from the defaults, so
            ' GetUserWorkDays returns it at once.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'SetUserWorkDays' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            ' This definition replaces the one written at the top of Version1 and also hides
            ' rows with HistArbeitszeitDef = 1. It needs the HistArbeitszeitDef column;
            ' without it the ALTER fails and the earlier definition stays.
            sql = "ALTER PROCEDURE [dbo].[GetUserWorkDays]
	@userID BIGINT
AS
BEGIN
	SELECT userID, UserWorkDay.weekDayID, WeekDayIdentity.WeekDayLabel, workTime
	FROM UserWorkDay
	JOIN WeekDayIdentity ON UserWorkDay.weekDayID = WeekDayIdentity.weekDayID
	WHERE userID = @userID AND geloescht = 0 AND aktiv = 1 AND HistArbeitszeitDef = 0
	ORDER BY UserWorkDay.weekDayID ASC
END"

            ' A row with HistArbeitszeitDef 1 stays in the table but is no longer returned.
            ' DeleteUserWorkDays and SetUserWorkDay above skip the same rows, so none of the three
            ' procedures touches them.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'GetUserWorkDays' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try


        Try
            ' Time_Kunde_User references TimeKunde(id) and User(userID). Neither is created in
            ' Version1, so both must already exist for the foreign keys to be added. Each
            ' foreign key column must keep the type of the key it references.
            If Not DatabaseTableExists("Time_Kunde_User") Then
                ' erstelltUserID and erstelltAm are NOT NULL without defaults, so every insert
                ' must supply them, while deleted starts at 0. Each kundeId and UserId must name
                ' an existing TimeKunde or User row.
                sql = "CREATE TABLE [dbo].[Time_Kunde_User] (
                [id] [bigint] IDENTITY(1,1) NOT NULL,
                [kundeId] [bigint] NOT NULL,
                [UserId] [bigint] NOT NULL,
                [deleted] [bit] NOT NULL DEFAULT (0),
                [erstelltUserID] [bigint] NOT NULL,
                [erstelltAm] [datetimeoffset](7) NOT NULL,
                [geaendertUserID] [bigint] NULL,
                [geaendertAm] [datetime] NULL
            PRIMARY KEY CLUSTERED (
                [id] ASC
            ) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
            ) ON [PRIMARY]
            ALTER TABLE [dbo].[Time_Kunde_User]  WITH CHECK ADD  CONSTRAINT [FK_TimeKundeUser_TimeKunde] FOREIGN KEY([kundeId])
            REFERENCES [dbo].[TimeKunde]([id])
            ALTER TABLE [dbo].[Time_Kunde_User] CHECK CONSTRAINT [FK_TimeKundeUser_TimeKunde]
            ALTER TABLE [dbo].[Time_Kunde_User]  WITH CHECK ADD  CONSTRAINT [FK_TimeKundeUser_User] FOREIGN KEY([UserId])
            REFERENCES [dbo].[User]([userID])
            ALTER TABLE [dbo].[Time_Kunde_User] CHECK CONSTRAINT [FK_TimeKundeUser_User]"

                ' If the CREATE part runs and an ALTER then fails on a missing TimeKunde or User,
                ' the table stays without its constraints. Later runs skip this step because the
                ' table exists.
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Time_Kunde_User (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            If Not DatabaseTableExists("Time_Kunde_Type") Then
                ' Foreign keys to TimeKunde(id) and TimeTableType(timeTableTypeID); both
                ' tables must already exist.
                sql = "CREATE TABLE [dbo].[Time_Kunde_Type] (
                [id] [bigint] IDENTITY(1,1) NOT NULL,
                [kundeId] [bigint] NOT NULL,
                [typeId] [int] NOT NULL,
                [deleted] [bit] NOT NULL DEFAULT (0),
                [erstelltUserID] [bigint] NOT NULL,
                [erstelltAm] [datetimeoffset](7) NOT NULL,
                [geaendertUserID] [bigint] NULL,
                [geaendertAm] [datetime] NULL
            PRIMARY KEY CLUSTERED (
                [id] ASC
            ) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
            ) ON [PRIMARY]
            ALTER TABLE [dbo].[Time_Kunde_Type]  WITH CHECK ADD  CONSTRAINT [FK_TimeKundeType_TimeKunde] FOREIGN KEY([kundeId])
            REFERENCES [dbo].[TimeKunde]([id])
            ALTER TABLE [dbo].[Time_Kunde_Type] CHECK CONSTRAINT [FK_TimeKundeType_TimeKunde]
            ALTER TABLE [dbo].[Time_Kunde_Type]  WITH CHECK ADD  CONSTRAINT [FK_TimeKundeType_TimeTableType] FOREIGN KEY([typeId])
            REFERENCES [dbo].[TimeTableType]([timeTableTypeID])
            ALTER TABLE [dbo].[Time_Kunde_Type] CHECK CONSTRAINT [FK_TimeKundeType_TimeTableType]"

                ' kundeId is bigint and typeId is int. Each must keep the type of the column it
                ' references. erstelltUserID and erstelltAm must be supplied on every insert.
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Time_Kunde_Type (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            If Not DatabaseTableExists("Time_Projekt_Type") Then
                ' projektId must keep the type of TimeTableProject(timeTableProjectID),
                ' because a foreign key column must match the referenced column's type.
                sql = "CREATE TABLE [dbo].[Time_Projekt_Type] (
                [id] [bigint] IDENTITY(1,1) NOT NULL,
                [projektId] [int] NOT NULL,
                [typeId] [int] NOT NULL,
                [deleted] [bit] NOT NULL DEFAULT (0),
                [erstelltUserID] [bigint] NOT NULL,
                [erstelltAm] [datetimeoffset](7) NOT NULL,
                [geaendertUserID] [bigint] NULL,
                [geaendertAm] [datetime] NULL
            PRIMARY KEY CLUSTERED (
                [id] ASC
            ) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
            ) ON [PRIMARY]
            ALTER TABLE [dbo].[Time_Projekt_Type]  WITH CHECK ADD  CONSTRAINT [FK_TimeProjektType_TimeTableProject] FOREIGN KEY([projektId])
            REFERENCES [dbo].[TimeTableProject]([timeTableProjectID])
            ALTER TABLE [dbo].[Time_Projekt_Type] CHECK CONSTRAINT [FK_TimeProjektType_TimeTableProject]
            ALTER TABLE [dbo].[Time_Projekt_Type]  WITH CHECK ADD  CONSTRAINT [FK_TimeProjektType_TimeTableType] FOREIGN KEY([typeId])
            REFERENCES [dbo].[TimeTableType]([timeTableTypeID])
            ALTER TABLE [dbo].[Time_Projekt_Type] CHECK CONSTRAINT [FK_TimeProjektType_TimeTableType]"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Time_Projekt_Type (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            ' LaenderISOCode holds at most 7 characters, matching @LandISO NVARCHAR(7) in
            ' SetDateList. Both procedures below name this column, so this step must come
            ' before them.
            If DatabaseTableExists("DateList") AndAlso Not DatabaseColumnExists("DateList", "LaenderISOCode") Then
                ' The column is nullable without a default. Every existing list reads NULL until
                ' SetDateList is called for it with a non-NULL @LandISO.
                sql = "ALTER TABLE [dbo].[DateList] ADD [LaenderISOCode] [nvarchar](7) NULL"
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für DateList (add ein Spalten) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        Try
            sql = ""
            ' GetUserDefinedDateLists returns only lists whose DateListType is 'USERDEFINED'.
            ' LaenderISOCode is NULL for lists saved without a code.
            If Not ExistStoredProcedure("[GetUserDefinedDateLists]") Then
                ' The join to DateListType is an inner join, so a list whose dateListTypeID has no
                ' DateListType row is not returned. No ORDER BY is given, so the row order is not
                ' fixed.
                sql = "CREATE PROCEDURE [dbo].[GetUserDefinedDateLists]
AS
BEGIN
	SELECT DateList.dateListID,DateList.dateListName,DateList.dateListTypeID, DateListType.dateListType,
	DateList.foreColor, Datelist.backColor, parentDateListID, DateList.LaenderISOCode
	FROM DateList
	JOIN DateListType ON DateList.dateListTypeID= DateListType.dateListTypeID
	WHERE DateListType.dateListType = 'USERDEFINED'
END"
            Else
                sql = "ALTER PROCEDURE [dbo].[GetUserDefinedDateLists]
AS
BEGIN
	SELECT DateList.dateListID,DateList.dateListName,DateList.dateListTypeID, DateListType.dateListType,
	DateList.foreColor, Datelist.backColor, parentDateListID, DateList.LaenderISOCode
	FROM DateList
	JOIN DateListType ON DateList.dateListTypeID= DateListType.dateListTypeID
	WHERE DateListType.dateListType = 'USERDEFINED'
END"
            End If
            ' If LaenderISOCode was not added above, the server rejects this definition over the
            ' unknown column. Any earlier definition then stays in place, and the failure is
            ' logged.
            _connection.ThreadSafeQueryCommand(sql, True)

        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'GetUserDefinedDateLists' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try


        ' Prozedur für DateList Prozedur
        Try
            ' Inside the date loop, @actID is set to 0 before the SELECT because a SELECT that
            ' finds no row leaves the variable unchanged. Without the reset, a new date would
            ' keep the id from the previous pass and update that row instead of inserting. The
            ' cursor reads SELECT * FROM @tempDate into a fixed variable list, so the column
            ' order of @tempDate and both FETCH statements must change together. Dates are
            ' matched to existing rows by their calendarDate value within the list. A date
            ' given twice ends as one row, because the second fetch finds and updates the row
            ' the first one inserted. Each date string goes through CONVERT(DATETIME, ...),
            ' which reads ambiguous formats according to the session's date settings. The ISO
            ' form yyyy-mm-ddThh:mi:ss reads the same under every setting. The numeric lists
            ' are assigned from NVARCHAR into INT, TINYINT, BIGINT and FLOAT columns, so one
            ' non-numeric item raises a conversion error.
            sql = ""
            ' @LandISO decides which of the two DateList branches runs. When it is NULL, an
            ' insert leaves LaenderISOCode NULL and an update does not touch it, so passing
            ' NULL never clears a stored code. Any other value is written on both insert and
            ' update. @leaderUserID is added to the member list when it is missing. Every
            ' member row is then written with isLeader 1 for the leader and 0 for everyone
            ' else, so a former leader not named now loses the flag. Members missing from the
            ' list are deleted from User_Has_DateList.
            If Not ExistStoredProcedure("[SetDateList]") Then
                ' SetDateList saves one date list with its members and dates. A @dateListID of
                ' NULL or 0 inserts a new DateList row, and any other value updates that row.
                ' The resulting id comes back both through the OUT parameter and as the single
                ' result row. The per-date lists (@dateNames, @dateTypeList, @offsetDaysList
                ' and the others) are split on ';' and matched to @dates by position, so item
                ' n of each list belongs to the nth date. For example, @dates 'd1;d2' with
                ' @dateNames 'A;B' names d1 'A' and d2 'B'. A shorter list leaves the
                ' remaining dates NULL in that column, and extra items match no countID and
                ' are dropped. When @dates is NULL or '', the block that fills @tempDate is
                ' skipped and @tempDate stays empty. The NOT IN delete further down then
                ' removes every CalendarDate row of this list.
                sql = "CREATE PROCEDURE [dbo].[SetDateList]
	@dateListID INT OUT,
	@dateListName NVARCHAR(255),
	@dateListTypeID INT = 0,
	@foreColor INT = -16777216,
	@backColor INT = -5383962,
	@userIDs VARCHAR(MAX) = NULL,
	@dates VARCHAR(MAX) = NULL,
	@leaderUserID BIGINT = NULL,
	@dateNames VARCHAR(MAX) = NULL,
	@dateTypeList VARCHAR(MAX) = NULL,
	@offsetDaysList VARCHAR(MAX) = NULL,
	@switchWeekDay1List VARCHAR(MAX) = NULL,
	@offsetDaysSWD1List VARCHAR(MAX) = NULL,
	@switchWeekDay2List VARCHAR(MAX) = NULL,
	@offsetDaysSWD2List VARCHAR(MAX) = NULL,
	@calendarWeekOffsetList VARCHAR(MAX) = NULL,
	@complexMonthList VARCHAR(MAX) = NULL,
	@relatedCalendarDateIDList VARCHAR(MAX) = NULL,
	@vacationSubtractionValueList VARCHAR(MAX) = NULL,
	@parentDateListID INT = 0,
	@LandISO NVARCHAR(7) = NULL
AS
BEGIN
	DECLARE @usr_cursor CURSOR
	DECLARE @date_cursor CURSOR
	DECLARE @countID INT
	DECLARE @value NVARCHAR(MAX)

	DECLARE @calendarDateName VARCHAR(255)
	DECLARE @calendarDateTypeID VARCHAR(25)
	DECLARE @offsetDays INT
	DECLARE @switchWeekDay1 INT
	DECLARE @offsetDaysSWD1 INT
	DECLARE @switchWeekDay2 INT
	DECLARE @offsetDaysSWD2 INT
	DECLARE @calendarWeekOffset INT
	DECLARE @complexMonth TINYINT
	DECLARE @relatedCalendarDateID BIGINT
	DECLARE @vacationSubtractionValue FLOAT

	DECLARE @actUserID BIGINT
	DECLARE @actDate DATETIME
	DECLARE @isLeader BIT

	DECLARE @actID BIGINT
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @tempDate TABLE
	(
		countID INT,
		calendarDate DATETIME,
		calendarDateName VARCHAR(255),
		calendarDateTypeID VARCHAR(25),
		offsetDays INT,
		switchWeekDay1 INT,
		offsetDaysSWD1 INT,
		switchWeekDay2 INT,
		offsetDaysSWD2 INT,
		calendarWeekOffset INT,
		complexMonth TINYINT,
		relatedCalendarDateID BIGINT,
		vacationSubtractionValue FLOAT
	)
	
	IF @userIDs = NULL
	BEGIN
		SET @userIDs = ''
	END
	
	IF @dates = NULL
	BEGIN
		SET @dates = ''
	END

	IF @dateNames = NULL
	BEGIN
		SET @dateNames = ''
	END

	IF @dateTypeList = NULL
	BEGIN
		SET @dateTypeList = ''
	END

	IF @offsetDaysList = NULL
	BEGIN
		SET @offsetDaysList = ''
	END

	IF @switchWeekDay1List = NULL
	BEGIN
		SET @switchWeekDay1List = ''
	END

	IF @offsetDaysSWD1List = NULL
	BEGIN
		SET @offsetDaysSWD1List = ''
	END

	IF @switchWeekDay2List = NULL
	BEGIN
		SET @switchWeekDay2List = ''
	END

	IF @offsetDaysSWD2List = NULL
	BEGIN
		SET @offsetDaysSWD2List = ''
	END

	IF @calendarWeekOffsetList = NULL
	BEGIN
		SET @calendarWeekOffsetList = ''
	END

	IF @complexMonthList = NULL
	BEGIN
		SET @complexMonthList = ''
	END

	IF @relatedCalendarDateIDList = NULL
	BEGIN
		SET @relatedCalendarDateIDList = ''
	END

	IF @vacationSubtractionValueList = NULL
	BEGIN
		SET @vacationSubtractionValueList = ''
	END
	
	IF @LandISO IS NULL
	BEGIN
	--- LandISO NICHT berücksichtigen START
	IF @dateListID IS NULL OR @dateListID = 0
	BEGIN
		INSERT INTO DateList
		(dateListName, dateListTypeID,
		foreColor, backColor, parentDateListID)
		VALUES
		(@dateListName, @dateListTypeID,
		@foreColor, @backColor, @parentDateListID)
		
		SET @dateListID = SCOPE_IDENTITY()
	END
	ELSE
	BEGIN
		UPDATE DateList
		SET dateListName = @dateListName,
		dateListTypeID = @dateListTypeID,
		foreColor = @foreColor,
		backColor = @backColor,
		parentDateListID = @parentDateListID
		WHERE dateListID = @dateListID
	END
	--- LandISO NICHT berücksichtigen END
	END
	ELSE
	BEGIN
	--- LandISO berücksichtigen START
	IF @dateListID IS NULL OR @dateListID = 0
	BEGIN
		INSERT INTO DateList
		(dateListName, dateListTypeID,
		foreColor, backColor, parentDateListID, LaenderISOCode)
		VALUES
		(@dateListName, @dateListTypeID,
		@foreColor, @backColor, @parentDateListID, @LandISO)
		
		SET @dateListID = SCOPE_IDENTITY()
	END
	ELSE
	BEGIN
		UPDATE DateList
		SET dateListName = @dateListName,
		dateListTypeID = @dateListTypeID,
		foreColor = @foreColor,
		backColor = @backColor,
		parentDateListID = @parentDateListID,
		LaenderISOCode = @LandISO
		WHERE dateListID = @dateListID
	END
	--- LandISO berücksichtigen ENDE

	END

	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @usr_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@userIDs, ';')
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempUserID (userID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @usr_cursor
		INTO @value
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	
	IF NOT EXISTS (SELECT * FROM @tempUserID WHERE userID = @leaderUserID)
	BEGIN
		IF NOT @leaderUserID IS NULL
			INSERT INTO @tempUserID (userID) VALUES (@leaderUserID)
	END
	------------------------------------------------------------
	IF @dates != ''
	BEGIN
	-- Get dates into temporary table. -------------------------
		SET @countID = 0
		SET @value = ''
	
		SET @date_cursor = CURSOR FOR
		SELECT value FROM SplitToVarcharTable(@dates, ';')
	
		OPEN @date_cursor
	
		FETCH NEXT FROM @date_cursor
		INTO @value
	
		WHILE @@FETCH_STATUS = 0
		BEGIN
			INSERT INTO @tempDate(countID, calendarDate)
			VALUES (@countID, CONVERT(DATETIME, @value))
		
			SET @countID = @countID + 1

			FETCH NEXT FROM @date_cursor
			INTO @value
		END
	
		CLOSE @date_cursor
		DEALLOCATE @date_cursor
	-- ---------------------------------------------------------
	END

	-- Get dateNames into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@dateNames, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET calendarDateName = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get datetypeList into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@dateTypeList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET calendarDateTypeID = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get offsetDaysList into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@offsetDaysList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET offsetDays = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get switchWeekDay1 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@switchWeekDay1List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET switchWeekDay1 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get offsetDaysSWD1 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@offsetDaysSWD1List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET offsetDaysSWD1 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get switchWeekDay2 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@switchWeekDay2List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET switchWeekDay2 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get offsetDaysSWD2 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@offsetDaysSWD2List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET offsetDaysSWD2 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get calendarWeekOffset into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@calendarWeekOffsetList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET calendarWeekOffset = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get complexMonth into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@complexMonthList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET complexMonth = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get relatedCalendarDateID into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@relatedCalendarDateIDList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET relatedCalendarDateID = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get vacationSubtractionValue into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@vacationSubtractionValueList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET vacationSubtractionValue = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------
	
	-- Delete unused values from database. ---------------------
	DELETE FROM User_Has_DateList
	WHERE dateListID = @dateListID AND userID NOT IN
	(SELECT userID FROM @tempUserID)
	
	DELETE FROM CalendarDate
	WHERE relatedCalendarDateID IN
	(SELECT calendarDateID FROM CalendarDate
	WHERE dateListID = @dateListID AND calendarDate NOT IN
	(SELECT calendarDate FROM @tempDate))

	DELETE FROM CalendarDate
	WHERE dateListID = @dateListID AND calendarDate NOT IN
	(SELECT calendarDate FROM @tempDate)
	-- ---------------------------------------------------------
	
	-- Set user ids into User_has_DateList table. --------------
	SET @actUserID = 0
	
	SET @usr_cursor = CURSOR FOR
	SELECT userID FROM @tempUserID
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @actUserID
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		SET @isLeader = 0
		
		IF @actUserID = @leaderUserID
		BEGIN
			SET @isLeader = 1
		END
		
		IF NOT EXISTS (SELECT userID FROM User_Has_DateList
				WHERE userID = @actUserID AND
				dateListID = @dateListID)
			INSERT INTO User_has_DateList (userID, dateListID, isLeader)
			VALUES (@actUserID, @dateListID, @isLeader)
		ELSE
			UPDATE User_Has_DateList SET isLeader = @isLeader
			WHERE userID = @actUserID AND dateListID = @dateListID
		
		FETCH NEXT FROM @usr_cursor
		INTO @actUserID
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	------------------------------------------------------------
	
	-- Set dates into CalendarDate table. ----------------------
	SET @actDate = NULL
	
	SET @date_cursor = CURSOR FOR
	SELECT * FROM @tempDate
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @countID, @actDate, @calendarDateName, @calendarDateTypeID, @offsetDays,
	@switchWeekDay1, @offsetDaysSWD1,
	@switchWeekDay2, @offsetDaysSWD2,
	@calendarWeekOffset, @complexMonth,
	@relatedCalendarDateID, @vacationSubtractionValue
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		
		SET @actID = 0

		SELECT @actID = calendarDateID FROM CalendarDate
		WHERE calendarDate = @actDate AND
		dateListID = @dateListID

		IF @actID IS NULL
		BEGIN
			SET @actID = 0
		END

		IF @actID = 0
		BEGIN
			INSERT INTO CalendarDate
			(calendarDate, calendarDateName, dateListID, calendarDateTypeID,
			offsetDays,
			switchWeekDay1, offsetDaysSWD1,
			switchWeekDay2, offsetDaysSWD2,
			calendarWeekOffset, complexMonth,
			relatedCalendarDateID, vacationSubtractionValue)
			VALUES
			(@actDate, @calendarDateName, @dateListID, @calendarDateTypeID,
			@offsetDays,
			@switchWeekDay1, @offsetDaysSWD1,
			@switchWeekDay2, @offsetDaysSWD2,
			@calendarWeekOffset, @complexMonth,
			@relatedCalendarDateID, @vacationSubtractionValue)
		END
		ELSE
		BEGIN
			UPDATE CalendarDate SET
			calendarDate = @actDate, calendarDateName = @calendarDateName, dateListID = @dateListID,
			calendarDateTypeID = @calendarDateTypeID, offsetDays = @offsetDays,
			switchWeekDay1 = @switchWeekDay1, offsetDaysSWD1 = @offsetDaysSWD1,
			switchWeekDay2 = @switchWeekDay2, offsetDaysSWD2 = @offsetDaysSWD2,
			calendarWeekOffset = @calendarWeekOffset, complexMonth = @complexMonth,
			relatedCalendarDateID = @relatedCalendarDateID, vacationSubtractionValue = @vacationSubtractionValue
			WHERE
			calendarDateID = @actID
		END
		
		FETCH NEXT FROM @date_cursor
		INTO @countID, @actDate, @calendarDateName, @calendarDateTypeID, @offsetDays,
		@switchWeekDay1, @offsetDaysSWD1,
		@switchWeekDay2, @offsetDaysSWD2,
		@calendarWeekOffset, @complexMonth,
		@relatedCalendarDateID, @vacationSubtractionValue

	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	------------------------------------------------------------
	
	SELECT @dateListID AS dateListID
END"
            Else
                ' This ALTER text must stay identical to the CREATE text above. Which one runs
                ' depends only on whether SetDateList already exists, so a change made in one
                ' branch alone gives different databases different behaviour.
                sql = "ALTER PROCEDURE [dbo].[SetDateList]
	@dateListID INT OUT,
	@dateListName NVARCHAR(255),
	@dateListTypeID INT = 0,
	@foreColor INT = -16777216,
	@backColor INT = -5383962,
	@userIDs VARCHAR(MAX) = NULL,
	@dates VARCHAR(MAX) = NULL,
	@leaderUserID BIGINT = NULL,
	@dateNames VARCHAR(MAX) = NULL,
	@dateTypeList VARCHAR(MAX) = NULL,
	@offsetDaysList VARCHAR(MAX) = NULL,
	@switchWeekDay1List VARCHAR(MAX) = NULL,
	@offsetDaysSWD1List VARCHAR(MAX) = NULL,
	@switchWeekDay2List VARCHAR(MAX) = NULL,
	@offsetDaysSWD2List VARCHAR(MAX) = NULL,
	@calendarWeekOffsetList VARCHAR(MAX) = NULL,
	@complexMonthList VARCHAR(MAX) = NULL,
	@relatedCalendarDateIDList VARCHAR(MAX) = NULL,
	@vacationSubtractionValueList VARCHAR(MAX) = NULL,
	@parentDateListID INT = 0,
	@LandISO NVARCHAR(7) = NULL
AS
BEGIN
	DECLARE @usr_cursor CURSOR
	DECLARE @date_cursor CURSOR
	DECLARE @countID INT
	DECLARE @value NVARCHAR(MAX)

	DECLARE @calendarDateName VARCHAR(255)
	DECLARE @calendarDateTypeID VARCHAR(25)
	DECLARE @offsetDays INT
	DECLARE @switchWeekDay1 INT
	DECLARE @offsetDaysSWD1 INT
	DECLARE @switchWeekDay2 INT
	DECLARE @offsetDaysSWD2 INT
	DECLARE @calendarWeekOffset INT
	DECLARE @complexMonth TINYINT
	DECLARE @relatedCalendarDateID BIGINT
	DECLARE @vacationSubtractionValue FLOAT

	DECLARE @actUserID BIGINT
	DECLARE @actDate DATETIME
	DECLARE @isLeader BIT

	DECLARE @actID BIGINT
	
	DECLARE @tempUserID TABLE
	(
		userID BIGINT
	)
	
	DECLARE @tempDate TABLE
	(
		countID INT,
		calendarDate DATETIME,
		calendarDateName VARCHAR(255),
		calendarDateTypeID VARCHAR(25),
		offsetDays INT,
		switchWeekDay1 INT,
		offsetDaysSWD1 INT,
		switchWeekDay2 INT,
		offsetDaysSWD2 INT,
		calendarWeekOffset INT,
		complexMonth TINYINT,
		relatedCalendarDateID BIGINT,
		vacationSubtractionValue FLOAT
	)
	
	IF @userIDs = NULL
	BEGIN
		SET @userIDs = ''
	END
	
	IF @dates = NULL
	BEGIN
		SET @dates = ''
	END

	IF @dateNames = NULL
	BEGIN
		SET @dateNames = ''
	END

	IF @dateTypeList = NULL
	BEGIN
		SET @dateTypeList = ''
	END

	IF @offsetDaysList = NULL
	BEGIN
		SET @offsetDaysList = ''
	END

	IF @switchWeekDay1List = NULL
	BEGIN
		SET @switchWeekDay1List = ''
	END

	IF @offsetDaysSWD1List = NULL
	BEGIN
		SET @offsetDaysSWD1List = ''
	END

	IF @switchWeekDay2List = NULL
	BEGIN
		SET @switchWeekDay2List = ''
	END

	IF @offsetDaysSWD2List = NULL
	BEGIN
		SET @offsetDaysSWD2List = ''
	END

	IF @calendarWeekOffsetList = NULL
	BEGIN
		SET @calendarWeekOffsetList = ''
	END

	IF @complexMonthList = NULL
	BEGIN
		SET @complexMonthList = ''
	END

	IF @relatedCalendarDateIDList = NULL
	BEGIN
		SET @relatedCalendarDateIDList = ''
	END

	IF @vacationSubtractionValueList = NULL
	BEGIN
		SET @vacationSubtractionValueList = ''
	END
	
	IF @LandISO IS NULL
	BEGIN
	--- LandISO NICHT berücksichtigen START
	IF @dateListID IS NULL OR @dateListID = 0
	BEGIN
		INSERT INTO DateList
		(dateListName, dateListTypeID,
		foreColor, backColor, parentDateListID)
		VALUES
		(@dateListName, @dateListTypeID,
		@foreColor, @backColor, @parentDateListID)
		
		SET @dateListID = SCOPE_IDENTITY()
	END
	ELSE
	BEGIN
		UPDATE DateList
		SET dateListName = @dateListName,
		dateListTypeID = @dateListTypeID,
		foreColor = @foreColor,
		backColor = @backColor,
		parentDateListID = @parentDateListID
		WHERE dateListID = @dateListID
	END
	--- LandISO NICHT berücksichtigen END
	END
	ELSE
	BEGIN
	--- LandISO berücksichtigen START
	IF @dateListID IS NULL OR @dateListID = 0
	BEGIN
		INSERT INTO DateList
		(dateListName, dateListTypeID,
		foreColor, backColor, parentDateListID, LaenderISOCode)
		VALUES
		(@dateListName, @dateListTypeID,
		@foreColor, @backColor, @parentDateListID, @LandISO)
		
		SET @dateListID = SCOPE_IDENTITY()
	END
	ELSE
	BEGIN
		UPDATE DateList
		SET dateListName = @dateListName,
		dateListTypeID = @dateListTypeID,
		foreColor = @foreColor,
		backColor = @backColor,
		parentDateListID = @parentDateListID,
		LaenderISOCode = @LandISO
		WHERE dateListID = @dateListID
	END
	--- LandISO berücksichtigen ENDE

	END

	-- Get user ids into temporary table. ----------------------
	SET @value = ''
	
	SET @usr_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@userIDs, ';')
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		INSERT INTO @tempUserID (userID)
		VALUES (CONVERT(BIGINT, @value))
		
		FETCH NEXT FROM @usr_cursor
		INTO @value
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	
	IF NOT EXISTS (SELECT * FROM @tempUserID WHERE userID = @leaderUserID)
	BEGIN
		IF NOT @leaderUserID IS NULL
			INSERT INTO @tempUserID (userID) VALUES (@leaderUserID)
	END
	------------------------------------------------------------
	IF @dates != ''
	BEGIN
	-- Get dates into temporary table. -------------------------
		SET @countID = 0
		SET @value = ''
	
		SET @date_cursor = CURSOR FOR
		SELECT value FROM SplitToVarcharTable(@dates, ';')
	
		OPEN @date_cursor
	
		FETCH NEXT FROM @date_cursor
		INTO @value
	
		WHILE @@FETCH_STATUS = 0
		BEGIN
			INSERT INTO @tempDate(countID, calendarDate)
			VALUES (@countID, CONVERT(DATETIME, @value))
		
			SET @countID = @countID + 1

			FETCH NEXT FROM @date_cursor
			INTO @value
		END
	
		CLOSE @date_cursor
		DEALLOCATE @date_cursor
	-- ---------------------------------------------------------
	END

	-- Get dateNames into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@dateNames, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET calendarDateName = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get datetypeList into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@dateTypeList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET calendarDateTypeID = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get offsetDaysList into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@offsetDaysList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET offsetDays = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get switchWeekDay1 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@switchWeekDay1List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET switchWeekDay1 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get offsetDaysSWD1 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@offsetDaysSWD1List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET offsetDaysSWD1 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get switchWeekDay2 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@switchWeekDay2List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET switchWeekDay2 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get offsetDaysSWD2 into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@offsetDaysSWD2List, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET offsetDaysSWD2 = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get calendarWeekOffset into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@calendarWeekOffsetList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET calendarWeekOffset = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get complexMonth into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@complexMonthList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET complexMonth = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get relatedCalendarDateID into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@relatedCalendarDateIDList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET relatedCalendarDateID = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------

	-- Get vacationSubtractionValue into temporary table. -------------------------
	SET @countID = 0
	SET @value = ''
	
	SET @date_cursor = CURSOR FOR
	SELECT value FROM SplitToVarcharTable(@vacationSubtractionValueList, ';')
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @value
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		UPDATE @tempDate SET vacationSubtractionValue = @value
		WHERE countID = @countID
		
		SET @countID = @countID + 1

		FETCH NEXT FROM @date_cursor
		INTO @value
	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	-- ---------------------------------------------------------
	
	-- Delete unused values from database. ---------------------
	DELETE FROM User_Has_DateList
	WHERE dateListID = @dateListID AND userID NOT IN
	(SELECT userID FROM @tempUserID)
	
	DELETE FROM CalendarDate
	WHERE relatedCalendarDateID IN
	(SELECT calendarDateID FROM CalendarDate
	WHERE dateListID = @dateListID AND calendarDate NOT IN
	(SELECT calendarDate FROM @tempDate))

	DELETE FROM CalendarDate
	WHERE dateListID = @dateListID AND calendarDate NOT IN
	(SELECT calendarDate FROM @tempDate)
	-- ---------------------------------------------------------
	
	-- Set user ids into User_has_DateList table. --------------
	SET @actUserID = 0
	
	SET @usr_cursor = CURSOR FOR
	SELECT userID FROM @tempUserID
	
	OPEN @usr_cursor
	
	FETCH NEXT FROM @usr_cursor
	INTO @actUserID
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		SET @isLeader = 0
		
		IF @actUserID = @leaderUserID
		BEGIN
			SET @isLeader = 1
		END
		
		IF NOT EXISTS (SELECT userID FROM User_Has_DateList
				WHERE userID = @actUserID AND
				dateListID = @dateListID)
			INSERT INTO User_has_DateList (userID, dateListID, isLeader)
			VALUES (@actUserID, @dateListID, @isLeader)
		ELSE
			UPDATE User_Has_DateList SET isLeader = @isLeader
			WHERE userID = @actUserID AND dateListID = @dateListID
		
		FETCH NEXT FROM @usr_cursor
		INTO @actUserID
	END
	
	CLOSE @usr_cursor
	DEALLOCATE @usr_cursor
	------------------------------------------------------------
	
	-- Set dates into CalendarDate table. ----------------------
	SET @actDate = NULL
	
	SET @date_cursor = CURSOR FOR
	SELECT * FROM @tempDate
	
	OPEN @date_cursor
	
	FETCH NEXT FROM @date_cursor
	INTO @countID, @actDate, @calendarDateName, @calendarDateTypeID, @offsetDays,
	@switchWeekDay1, @offsetDaysSWD1,
	@switchWeekDay2, @offsetDaysSWD2,
	@calendarWeekOffset, @complexMonth,
	@relatedCalendarDateID, @vacationSubtractionValue
	
	WHILE @@FETCH_STATUS = 0
	BEGIN
		
		SET @actID = 0

		SELECT @actID = calendarDateID FROM CalendarDate
		WHERE calendarDate = @actDate AND
		dateListID = @dateListID

		IF @actID IS NULL
		BEGIN
			SET @actID = 0
		END

		IF @actID = 0
		BEGIN
			INSERT INTO CalendarDate
			(calendarDate, calendarDateName, dateListID, calendarDateTypeID,
			offsetDays,
			switchWeekDay1, offsetDaysSWD1,
			switchWeekDay2, offsetDaysSWD2,
			calendarWeekOffset, complexMonth,
			relatedCalendarDateID, vacationSubtractionValue)
			VALUES
			(@actDate, @calendarDateName, @dateListID, @calendarDateTypeID,
			@offsetDays,
			@switchWeekDay1, @offsetDaysSWD1,
			@switchWeekDay2, @offsetDaysSWD2,
			@calendarWeekOffset, @complexMonth,
			@relatedCalendarDateID, @vacationSubtractionValue)
		END
		ELSE
		BEGIN
			UPDATE CalendarDate SET
			calendarDate = @actDate, calendarDateName = @calendarDateName, dateListID = @dateListID,
			calendarDateTypeID = @calendarDateTypeID, offsetDays = @offsetDays,
			switchWeekDay1 = @switchWeekDay1, offsetDaysSWD1 = @offsetDaysSWD1,
			switchWeekDay2 = @switchWeekDay2, offsetDaysSWD2 = @offsetDaysSWD2,
			calendarWeekOffset = @calendarWeekOffset, complexMonth = @complexMonth,
			relatedCalendarDateID = @relatedCalendarDateID, vacationSubtractionValue = @vacationSubtractionValue
			WHERE
			calendarDateID = @actID
		END
		
		FETCH NEXT FROM @date_cursor
		INTO @countID, @actDate, @calendarDateName, @calendarDateTypeID, @offsetDays,
		@switchWeekDay1, @offsetDaysSWD1,
		@switchWeekDay2, @offsetDaysSWD2,
		@calendarWeekOffset, @complexMonth,
		@relatedCalendarDateID, @vacationSubtractionValue

	END
	
	CLOSE @date_cursor
	DEALLOCATE @date_cursor
	------------------------------------------------------------
	
	SELECT @dateListID AS dateListID
END"
            End If
            ' CalendarDate rows are removed by two DELETE statements. The first removes every row,
            ' in any list, whose relatedCalendarDateID points at a date of this list that is no
            ' longer given. The second removes those dates themselves. The other way round, the
            ' inner SELECT would find nothing left to match. Stale members and dates are removed
            ' before anything is written. With @leaderUserID NULL, no member is added and the
            ' equality test is never true, so every member row gets isLeader 0.
            _connection.ThreadSafeQueryCommand(sql, True)
        Catch ex As Exception
            Dim msg = $"Ändern gespeicherte Prozedur 'SetDateList' (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        ' TABLE Themes 
        Try
            ' Themes has no primary key or unique constraint, so the same themeId and key may
            ' be stored more than once.
            If Not DatabaseTableExists("Themes") Then
                ' All three columns are NOT NULL with no default, so every insert supplies
                ' themeId, key and value, each of the last two up to 128 characters.
                sql = "CREATE TABLE [dbo].[Themes] (
[themeId] [Int] Not NULL,
[key] [nvarchar](128) Not NULL,
[value] [nvarchar](128) Not NULL )"

                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für Themes (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            ' A failure here is logged, and the TimeTable column step below still runs.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

        ' neue Spalte TimeTable - nettoZeitKorrekturTyp 
        Try
            ' Existing TimeTable rows get nettoZeitKorrekturTyp 0.
            If DatabaseTableExists("TimeTable") AndAlso Not DatabaseColumnExists("TimeTable", "nettoZeitKorrekturTyp") Then
                ' Inserts into TimeTable that omit nettoZeitKorrekturTyp also store 0.
                sql = "ALTER TABLE [dbo].[TimeTable] ADD [nettoZeitKorrekturTyp] [int] NOT NULL DEFAULT (0)"
                _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            Dim msg = $"Tabelle für TimeTable (add Spalten für nettoZeitKorrekturTyp) (version {Assembly.GetExecutingAssembly.GetName().Version.ToString()})"
            ' Version1 then returns normally, so failures caught by the step Catches never reach
            ' the caller.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, msg)
            Exit Try
        End Try

    End Sub


#End Region

End Class
