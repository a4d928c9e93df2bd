-- ============================================================================
-- Base schema of the absence management and time tracking database.
--
-- Creates every table, view, function and stored procedure the programs use,
-- at database version 2171 (table DBVersion) and with the global parameter
-- MGR_VERSION = 1.0.0.0 (assembly version of EvroLor.AbsenceManagement), so
-- that the update steps at start-up find nothing to add. It also holds the
-- reference rows the code relies on (change types, day times, week days,
-- date list types, entry classes, rights, mail templates, the administrator,
-- time-tracking types and settings).
--
-- Run it on an empty database, batch by batch (batches end at the GO lines),
-- e.g. with the SQL Server stand-in:  --create <database> BaseSchema.sql
--
-- Administrator login (user 0):
--   login name  ADMIN
--   password    Admin#2026
-- The password is stored as the program's Cryptor encryption of that text
-- (column User.loginPassword); change it after the first login
-- (AbsenceManager.SetAdminPassword).
--
-- The table License stays empty: without a licence the built-in demo
-- licence applies.
-- ============================================================================
-- ---------------------------------------------------------------------------
-- Versioning, parameters, settings
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[DBVersion] (
    [Version] [int] NOT NULL,
    [Datum] [datetime] NOT NULL
)
GO
CREATE TABLE [dbo].[GlobalParameter] (
    [parameter] [nvarchar](100) NOT NULL PRIMARY KEY,
    [value] [nvarchar](max) NULL
)
GO
CREATE TABLE [dbo].[UserSetting] (
    [userID] [bigint] NOT NULL,
    [setting] [nvarchar](100) NOT NULL,
    [value] [nvarchar](max) NULL,
    CONSTRAINT [PK_UserSetting] PRIMARY KEY ([userID], [setting])
)
GO
CREATE TABLE [dbo].[License] (
    [licenseID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [licData] [varbinary](max) NULL,
    [erstelltAm] [datetime] NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE [dbo].[RESTSession] (
    [sessionID] [nvarchar](100) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [timeout] [datetime] NOT NULL
)
GO
CREATE TABLE [dbo].[YearLock] (
    [year] [int] NOT NULL PRIMARY KEY,
    [locked] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[TextTemplate] (
    [textTemplateID] [varchar](50) NOT NULL PRIMARY KEY,
    [textTemplate] [nvarchar](max) NULL,
    [textTemplate_DE] [nvarchar](max) NULL,
    [textTemplate_GR] [nvarchar](max) NULL,
    [textTemplate_RU] [nvarchar](max) NULL
)
GO
CREATE TABLE [dbo].[UserActionLog] (
    [logID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [logActionID] [nvarchar](100) NOT NULL,
    [parameters] [nvarchar](max) NULL,
    [forUserID] [bigint] NULL,
    [logDate] [datetime] NOT NULL DEFAULT (GETDATE())
)
GO
-- ---------------------------------------------------------------------------
-- Users, organisational units, rights
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[User] (
    [userID] [bigint] IDENTITY(0,1) NOT NULL PRIMARY KEY,
    [surname] [nvarchar](100) NULL,
    [firstname] [nvarchar](100) NULL,
    [middlename] [nvarchar](100) NULL,
    [email] [nvarchar](255) NULL,
    [position] [nvarchar](255) NULL,
    [loginName] [nvarchar](100) NULL,
    [loginPassword] [nvarchar](max) NULL,
    [ntsid] [nvarchar](max) NULL,
    [isoCardId] [bigint] NULL DEFAULT (0),
    [genderValue] [varchar](10) NULL,
    [personalNumber] [nvarchar](50) NULL,
    [birthday] [datetime] NULL,
    [entryDate] [datetime] NULL DEFAULT ('1900-01-01'),
    [retirementDate] [datetime] NULL DEFAULT ('2200-01-01'),
    [visible] [bit] NOT NULL DEFAULT (1),
    [appVisible] [bit] NOT NULL DEFAULT (1),
    [memo] [nvarchar](max) NULL,
    [exchangeAddress] [nvarchar](255) NULL,
    [exchangeID] [nvarchar](255) NULL,
    [defaultDeputyID] [bigint] NOT NULL DEFAULT (0),
    [defaultDeputy2ID] [bigint] NOT NULL DEFAULT (0),
    [defaultDeputy3ID] [bigint] NOT NULL DEFAULT (0),
    [defaultDeputy4ID] [bigint] NOT NULL DEFAULT (0),
    [defaultDeputy5ID] [bigint] NOT NULL DEFAULT (0),
    [exclusionUserID] [bigint] NOT NULL DEFAULT (0),
    [userDefinedApproval] [bit] NOT NULL DEFAULT (0),
    [entryApprovalCount] [int] NOT NULL DEFAULT (1),
    [SubstitutionRequired] [bit] NOT NULL DEFAULT (0),
    [SubstitutionLimit] [int] NOT NULL DEFAULT (0),
    [SubstitutionLimitAction] [int] NOT NULL DEFAULT (0),
    [obligatorySubstitutes] [int] NOT NULL DEFAULT (0),
    [teilAbzug] [bit] NOT NULL DEFAULT (0),
    [exchangeSyncOwnInPersonal] [bit] NOT NULL DEFAULT (0),
    [exchangeSyncMembersInPersonal] [bit] NOT NULL DEFAULT (0),
    [exchangeSyncOwnInPublic] [bit] NOT NULL DEFAULT (0),
    [StellvertreterGruppe] [bigint] NULL,
    [lastCheckTime] [datetime] NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [deletedDate] [datetime] NULL
)
GO
-- the root unit (0) has the parent -1: the unit lists ask for the units below -1 to find it
CREATE TABLE [dbo].[OrganisationalUnit] (
    [organisationalUnitID] [int] IDENTITY(0,1) NOT NULL PRIMARY KEY,
    [organisationalUnitName] [nvarchar](255) NOT NULL,
    [parentOrganisationalUnitID] [int] NULL,
    [foreColor] [int] NULL,
    [backColor] [int] NULL,
    [exchangeCalendar] [nvarchar](255) NULL,
    [exchangeStoreID] [nvarchar](max) NULL,
    [minPresentUsers] [int] NOT NULL DEFAULT (0),
    [maxAbsentUsers] [int] NOT NULL DEFAULT (0),
    [minAllowedOvertimeMinutes] [int] NULL,
    [maxAllowedOvertimeMinutes] [int] NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
-- unitUserLevelID: 0 member, 1 assistant, 2 leader; unitUserTypeID: NORMAL, ALIAS, CONTROL, ONLY_PRIORITY, ...
CREATE TABLE [dbo].[OrganisationalUnit_has_User] (
    [organisationalUnitID] [int] NOT NULL,
    [userID] [bigint] NOT NULL,
    [unitUserLevelID] [int] NOT NULL DEFAULT (0),
    [unitUserTypeID] [varchar](20) NOT NULL DEFAULT ('NORMAL'),
    [priority] [int] NOT NULL DEFAULT (0)
)
GO
CREATE INDEX [IX_OrganisationalUnit_has_User_User] ON [dbo].[OrganisationalUnit_has_User] ([userID])
GO
CREATE TABLE [dbo].[UnitUserLevel] (
    [unitUserLevelID] [int] NOT NULL PRIMARY KEY,
    [unitUserLevel] [nvarchar](50) NOT NULL,
    [unitUserLevel_DE] [nvarchar](50) NULL
)
GO
CREATE TABLE [dbo].[OrganisationalUnitWorkDay] (
    [organisationalUnitID] [int] NOT NULL,
    [weekDayID] [int] NOT NULL,
    [workTime] [int] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[Authorisation] (
    [authorisationID] [varchar](100) NOT NULL PRIMARY KEY,
    [authorisation] [nvarchar](255) NOT NULL,
    [authorisation_DE] [nvarchar](255) NULL,
    [authorisation_GR] [nvarchar](255) NULL,
    [authorisation_RU] [nvarchar](255) NULL,
    [sortOrder] [int] NOT NULL DEFAULT (0)
)
GO
-- descriptions shown with the rights (see MSSQL_UpdateAuthDescription)
CREATE TABLE [dbo].[SYS_AUTH_DESCRIPTION] (
    [authorisationID] [varchar](100) NOT NULL PRIMARY KEY,
    [description] [nvarchar](max) NULL,
    [description_DE] [nvarchar](max) NULL
)
GO
CREATE TABLE [dbo].[User_has_Authorisation] (
    [userID] [bigint] NOT NULL,
    [authorisationID] [varchar](100) NOT NULL,
    [allowed] [bit] NOT NULL DEFAULT (1)
)
GO
CREATE TABLE [dbo].[OrganisationalUnit_has_Authorisation] (
    [organisationalUnitID] [int] NOT NULL,
    [unitUserLevelID] [int] NOT NULL,
    [authorisationID] [varchar](100) NOT NULL
)
GO
CREATE TABLE [dbo].[AuthorisationExtra] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [targetUserID] [bigint] NULL,
    [organisationalUnitID] [int] NULL,
    [authorisationID] [varchar](100) NOT NULL,
    [rightTyp] [int] NOT NULL DEFAULT (0),
    [allowed] [bit] NOT NULL DEFAULT (1)
)
GO
CREATE TABLE [dbo].[UserAttribute] (
    [userAttributeID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userAttribute] [nvarchar](255) NOT NULL,
    [userAttribute_DE] [nvarchar](255) NULL,
    [dataType] [varchar](20) NOT NULL DEFAULT ('TEXT'),
    [locked] [bit] NOT NULL DEFAULT (0),
    [visible] [bit] NOT NULL DEFAULT (1),
    [sortOrder] [int] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[UserAttributePredefinedValue] (
    [userAttributePredefinedValueID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userAttributeID] [int] NOT NULL,
    [predefinedValue] [nvarchar](255) NOT NULL,
    [predefinedValue_DE] [nvarchar](255) NULL
)
GO
CREATE TABLE [dbo].[User_has_UserAttribute] (
    [userID] [bigint] NOT NULL,
    [userAttributeID] [int] NOT NULL,
    [value] [nvarchar](max) NULL
)
GO
CREATE INDEX [IX_User_has_UserAttribute] ON [dbo].[User_has_UserAttribute] ([userID], [userAttributeID])
GO
CREATE TABLE [dbo].[Abwesenheitsausschluss] (
    [id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL,
    [userID] [bigint] NOT NULL,
    [exclusionID] [bigint] NOT NULL,
    [geloescht] [bit] NOT NULL,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [DateTime] NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [DateTime] NULL
)
GO
CREATE TABLE [dbo].[UserTreeViewSettings] (
    [treeID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL DEFAULT (0),
    [unitID] [int] NOT NULL DEFAULT (0),
    [IsExpanded] [bit] NOT NULL DEFAULT (1),
    [IsChecked] [bit] NOT NULL DEFAULT (0),
    [treeViewEnum] [int] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[Themes] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL DEFAULT (0),
    [name] [nvarchar](255) NULL,
    [value] [nvarchar](max) NULL
)
GO
-- ---------------------------------------------------------------------------
-- Work days
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[WeekDayIdentity] (
    [weekDayID] [int] NOT NULL PRIMARY KEY,
    [WeekDayLabel] [nvarchar](50) NOT NULL,
    [WeekDayLabel_DE] [nvarchar](50) NULL
)
GO
-- contextTyp 0 = user, 3 = partial deduction definition
-- weekDayID tinyint and abzugProzent int: the time-tracking readers cast them to byte and int
CREATE TABLE [dbo].[UserWorkDay] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [weekDayID] [tinyint] NOT NULL,
    [workTime] [int] NOT NULL DEFAULT (0),
    [abzugProzent] [int] NOT NULL DEFAULT (0),
    [HistArbeitszeitDef] [bit] NOT NULL DEFAULT (0),
    [contextTyp] [int] NOT NULL DEFAULT (0),
    [geloescht] [bit] NOT NULL DEFAULT (0),
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [gueltigVon] [datetimeoffset](7) NULL,
    [prozentual] [float] NOT NULL DEFAULT (100),
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
CREATE TABLE [dbo].[WorkDaysShadowNew] (
    [userID] [bigint] NOT NULL,
    [datum] [datetime] NOT NULL,
    [isWorkDay] [bit] NOT NULL DEFAULT (1)
)
GO
-- ---------------------------------------------------------------------------
-- Calendar entry reference tables
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[CalendarEntryClass] (
    [calendarEntryClassID] [varchar](20) NOT NULL PRIMARY KEY,
    [calendarEntryClass] [nvarchar](100) NOT NULL,
    [calendarEntryClass_DE] [nvarchar](100) NULL,
    [calendarEntryClass_GR] [nvarchar](100) NULL,
    [calendarEntryClass_RU] [nvarchar](100) NULL
)
GO
CREATE TABLE [dbo].[CalendarEntryDayType] (
    [calendarEntryDayTypeID] [varchar](10) NOT NULL PRIMARY KEY,
    [calendarEntryDayType] [nvarchar](50) NOT NULL,
    [calendarEntryDayType_DE] [nvarchar](50) NULL
)
GO
CREATE TABLE [dbo].[CalendarEntryCollisionType] (
    [calendarEntryCollisionTypeID] [varchar](10) NOT NULL PRIMARY KEY,
    [calendarEntryCollision] [nvarchar](20) NOT NULL,
    [calendarEntryCollision_DE] [nvarchar](20) NULL
)
GO
CREATE TABLE [dbo].[CalendarEntryDayTime] (
    [calendarEntryDayTimeID] [varchar](10) NOT NULL PRIMARY KEY,
    [calendarEntryDayTime] [nvarchar](50) NOT NULL,
    [calendarEntryDayTime_DE] [nvarchar](50) NULL,
    [calendarEntryDayTime_GR] [nvarchar](50) NULL,
    [calendarEntryDayTime_RU] [nvarchar](50) NULL
)
GO
-- displayPriority NULL: the change is hidden from the entry history
CREATE TABLE [dbo].[CalendarEntryChangeType] (
    [calendarEntryChangeTypeID] [varchar](20) NOT NULL PRIMARY KEY,
    [calendarEntryChangeType] [nvarchar](100) NOT NULL,
    [calendarEntryChangeType_DE] [nvarchar](100) NULL,
    [calendarEntryChangeType_GR] [nvarchar](100) NULL,
    [calendarEntryChangeType_RU] [nvarchar](100) NULL,
    [displayPriority] [int] NULL
)
GO
CREATE TABLE [dbo].[CalendarEntryType] (
    [calendarEntryTypeID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [calendarEntryType] [nvarchar](100) NOT NULL,
    [calendarEntryType_DE] [nvarchar](100) NULL,
    [calendarEntryClassID] [varchar](20) NOT NULL DEFAULT ('ABSENCE'),
    [calendarEntryCollisionTypeID] [varchar](10) NOT NULL DEFAULT ('NONE'),
    [isAbsence] [bit] NOT NULL DEFAULT (1),
    [visible] [bit] NULL DEFAULT (1),
    [planMode] [bit] NOT NULL DEFAULT (0),
    [multipleApproval] [bit] NOT NULL DEFAULT (0),
    [fullAssistantRights] [bit] NOT NULL DEFAULT (0),
    [outOfOfficeEmail] [bit] NOT NULL DEFAULT (0),
    [doExchangeEntry] [bit] NOT NULL DEFAULT (0),
    [chargeValue] [float] NOT NULL DEFAULT (0),
    [foreColor] [int] NULL,
    [backColor] [int] NULL,
    [calendarEntryDayTypeID] [varchar](10) NOT NULL DEFAULT ('WORKDAY'),
    [calendarEntryDayTimeID] [varchar](10) NOT NULL DEFAULT ('ALL_DAY'),
    [dayValue] [float] NOT NULL DEFAULT (1),
    [hourValue] [float] NOT NULL DEFAULT (0),
    [isCustom] [bit] NOT NULL DEFAULT (1),
    [visibleInApp] [bit] NOT NULL DEFAULT (1),
    [shortName] [nvarchar](10) NULL,
    [sendEmail] [bit] NOT NULL DEFAULT (1),
    [requestMode] [bit] NOT NULL DEFAULT (1),
    [approvalRequired] [bit] NOT NULL DEFAULT (1),
    [ignoreVisibleALTA] [bit] NOT NULL DEFAULT (0),
    [sortingNumber] [int] NOT NULL DEFAULT (0),
    [prioritaet] [int] NOT NULL DEFAULT (3),
    [isStellvertreterAktiviert] [bit] NOT NULL DEFAULT (0),
    [deputyActivation] [int] NOT NULL DEFAULT (0),
    [defaultStatus] [varchar](20) NOT NULL DEFAULT ('APPLICATION'),
    [istVerfuegbar] [bit] NOT NULL DEFAULT (0),
    [isCommentVisible] [bit] NOT NULL DEFAULT (1),
    [limitPossible] [bit] NOT NULL DEFAULT (0),
    [limitValue] [decimal](18, 2) NOT NULL DEFAULT (0),
    [limitType] [int] NOT NULL DEFAULT (0),
    [notificationType] [int] NOT NULL DEFAULT (0),
    [workdayRate] [decimal](18, 4) NULL,
    [noWorkdayRate] [decimal](18, 4) NULL,
    [sollZeit] [int] NULL,
    [calculatedChargeInDays] [bit] NOT NULL DEFAULT (0),
    [cancelApplication] [bit] NOT NULL DEFAULT (1),
    [cancelExecution] [bit] NOT NULL DEFAULT (1),
    [deputyVacationApprovalEnabled] [bit] NOT NULL DEFAULT (0),
    [isDeleted] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[CalendarEntryTypeApprovalSetting] (
    [userID] [bigint] NOT NULL,
    [calendarEntryTypeID] [int] NOT NULL,
    [multipleApproval] [bit] NOT NULL DEFAULT (0),
    [deputyNeeded] [bit] NOT NULL DEFAULT (0),
    [approvalNeeded] [bit] NOT NULL DEFAULT (1)
)
GO
CREATE TABLE [dbo].[CalendarEntryUserField] (
    [calendarEntryUserFieldID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [calendarEntryTypeID] [int] NOT NULL,
    [fieldName] [nvarchar](255) NOT NULL,
    [mandatory] [bit] NOT NULL DEFAULT (0),
    [listData] [nvarchar](max) NULL,
    [class] [nvarchar](50) NULL,
    [description] [nvarchar](max) NULL,
    [position] [int] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[CalendarEntryUserFieldValue] (
    [calendarEntryID] [bigint] NOT NULL,
    [calendarEntryUserFieldID] [int] NOT NULL,
    [fieldValue] [nvarchar](max) NULL
)
GO
-- ---------------------------------------------------------------------------
-- Calendar entries
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[SerialCalendarEntry] (
    [serialCalendarEntryID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [creationDate] [datetime] NOT NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE [dbo].[CalendarEntryGroups] (
    [calendarEntryGroupId] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetime] NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
-- status1..5: approval state of deputy 1..5 (DeputyStatus)
CREATE TABLE [dbo].[CalendarEntry] (
    [calendarEntryID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [entryStart] [datetime] NOT NULL,
    [entryEnd] [datetime] NOT NULL,
    [entryTimeStamp] [datetime] NOT NULL DEFAULT (GETDATE()),
    [caption] [nvarchar](255) NULL,
    [calendarEntryTypeID] [int] NOT NULL,
    [visible] [bit] NOT NULL DEFAULT (1),
    [enabled] [bit] NOT NULL DEFAULT (1),
    [deputyID] [bigint] NULL,
    [deputy2Id] [bigint] NULL,
    [deputy3Id] [bigint] NULL,
    [deputy4Id] [bigint] NULL,
    [deputy5Id] [bigint] NULL,
    [status1] [int] NOT NULL DEFAULT (0),
    [status2] [int] NOT NULL DEFAULT (0),
    [status3] [int] NOT NULL DEFAULT (0),
    [status4] [int] NOT NULL DEFAULT (0),
    [status5] [int] NOT NULL DEFAULT (0),
    [deputyApproved] [bit] NOT NULL DEFAULT (0),
    [approved] [bit] NOT NULL DEFAULT (0),
    [calendarEntryDayTimeID] [varchar](10) NOT NULL DEFAULT ('ALL_DAY'),
    [leaveChargeInDays] [float] NOT NULL DEFAULT (0),
    [calculatedChargeInDays] [float] NOT NULL DEFAULT (0),
    [overTimeMinutes] [int] NOT NULL DEFAULT (0),
    [isOverTimeCustom] [bit] NOT NULL DEFAULT (0),
    [comment] [nvarchar](max) NULL,
    [approveCount] [int] NOT NULL DEFAULT (0),
    [serialCalendarEntryID] [bigint] NULL,
    [groupId] [bigint] NULL,
    [synchronized] [bit] NOT NULL DEFAULT (0),
    [valid] [bit] NOT NULL DEFAULT (1),
    [useDays] [bit] NOT NULL DEFAULT (1),
    [subtractedFromZE] [bit] NOT NULL DEFAULT (0),
    [StartNachmittag] [int] NOT NULL DEFAULT (0),
    [EndVormittag] [int] NOT NULL DEFAULT (0),
    [CorrectionInfo] [int] NOT NULL DEFAULT (0),
    [recalculationUserID] [bigint] NULL,
    [recalculationDate] [datetime] NULL
)
GO
CREATE INDEX [IX_CalendarEntry_User_Start] ON [dbo].[CalendarEntry] ([userID], [entryStart], [entryEnd])
GO
CREATE TABLE [dbo].[CalendarEntryChange] (
    [calendarEntryChangeID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [calendarEntryID] [bigint] NOT NULL,
    [changerUserID] [bigint] NOT NULL,
    [changeDateTime] [datetime] NOT NULL,
    [calendarEntryChangeTypeID] [varchar](20) NOT NULL,
    [changeGuid] [nvarchar](50) NULL
)
GO
CREATE INDEX [IX_CalendarEntryChange_Entry] ON [dbo].[CalendarEntryChange] ([calendarEntryID], [changeDateTime])
GO
CREATE TABLE [dbo].[Calculation] (
    [calculationID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [calendarEntryID] [bigint] NOT NULL,
    [userID] [bigint] NOT NULL,
    [calendarEntryTypeID] [int] NOT NULL,
    [calendarEntryChangeTypeID] [varchar](20) NULL,
    [dayDate] [datetime] NOT NULL,
    [dayMultiplier] [float] NOT NULL DEFAULT (0),
    [dayMultiplierNeu] [float] NOT NULL DEFAULT (0),
    [dayMultiplierSave] [float] NOT NULL DEFAULT (0),
    [CorrectionInfo] [int] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL DEFAULT (0),
    [erstelltAm] [datetime] NULL,
    [geaendertUserID] [bigint] NULL DEFAULT (0),
    [geaendertAm] [datetime] NULL
)
GO
CREATE INDEX [IX_Calculation_CalendarEntryID] ON [dbo].[Calculation] ([calendarEntryID])
GO
-- ---------------------------------------------------------------------------
-- Leave
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[VacationLimit] (
    [userID] [bigint] NOT NULL,
    [vacationYear] [int] NOT NULL,
    [vacationLimitInDays] [decimal](18, 2) NOT NULL DEFAULT (0),
    [vacationExpiryDate] [datetime] NULL,
    [leaveOfPrevYear] [decimal](18, 2) NOT NULL DEFAULT (0),
    [overTimeLeaveOfPrevYear] [decimal](18, 2) NOT NULL DEFAULT (0),
    [leavePaid] [decimal](18, 2) NOT NULL DEFAULT (0),
    [leavePaidBeforeExpiry] [decimal](18, 2) NOT NULL DEFAULT (0),
    [extraLeave] [decimal](18, 2) NOT NULL DEFAULT (0),
    [extraLeaveComment] [nvarchar](max) NULL,
    [zusatzurlaub] [decimal](18, 2) NOT NULL DEFAULT (0),
    [notes] [nvarchar](max) NULL,
    [imported] [bit] NOT NULL DEFAULT (0),
    [manuallySet] [bit] NOT NULL DEFAULT (0),
    [setByUserID] [bigint] NOT NULL DEFAULT (0),
    [carriedLeaveIsModified] [bit] NOT NULL DEFAULT (0),
    CONSTRAINT [PK_VacationLimit] PRIMARY KEY ([userID], [vacationYear])
)
GO
-- ---------------------------------------------------------------------------
-- Date lists (holidays, projects, vacation lists) and dates
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[DateListType] (
    [dateListTypeID] [int] NOT NULL PRIMARY KEY,
    [dateListType] [nvarchar](50) NOT NULL,
    [dateListType_DE] [nvarchar](50) NULL
)
GO
CREATE TABLE [dbo].[DateList] (
    [dateListID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [dateListName] [nvarchar](255) NULL,
    [dateListTypeID] [int] NOT NULL,
    [foreColor] [int] NULL,
    [backColor] [int] NULL,
    [parentDateListID] [int] NOT NULL DEFAULT (0),
    [LaenderISOCode] [nvarchar](10) NULL
)
GO
CREATE TABLE [dbo].[CalendarDateType] (
    [calendarDateTypeID] [varchar](20) NOT NULL PRIMARY KEY,
    [calendarDateType] [nvarchar](50) NOT NULL
)
GO
CREATE TABLE [dbo].[CalendarDate] (
    [calendarDateID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [dateListID] [int] NOT NULL,
    [calendarDate] [datetime] NOT NULL,
    [calendarDateName] [nvarchar](255) NULL,
    [calendarDateTypeID] [varchar](20) NOT NULL DEFAULT ('FIXED_DATE'),
    [offsetDays] [int] NOT NULL DEFAULT (0),
    [switchWeekDay1] [int] NULL,
    [offsetDaysSWD1] [int] NOT NULL DEFAULT (0),
    [switchWeekDay2] [int] NULL,
    [offsetDaysSWD2] [int] NOT NULL DEFAULT (0),
    [calendarWeekOffset] [int] NOT NULL DEFAULT (0),
    [complexMonth] [int] NOT NULL DEFAULT (0),
    [relatedCalendarDateID] [bigint] NOT NULL DEFAULT (0),
    [vacationSubtractionValue] [decimal](18, 2) NOT NULL DEFAULT (1)
)
GO
CREATE TABLE [dbo].[User_has_DateList] (
    [userID] [bigint] NOT NULL,
    [dateListID] [int] NOT NULL,
    [isLeader] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[OrganisationalUnit_has_DateList] (
    [organisationalUnitID] [int] NOT NULL,
    [dateListID] [int] NOT NULL
)
GO
-- ---------------------------------------------------------------------------
-- Messages, notifications
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[Message] (
    [messageID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fromUserID] [bigint] NOT NULL DEFAULT (0),
    [toUserID] [bigint] NOT NULL DEFAULT (0),
    [calendarEntryID] [bigint] NULL,
    [firstEntryId] [bigint] NULL,
    [msgSubject] [nvarchar](max) NULL,
    [msgBody] [nvarchar](max) NULL,
    [msgDate] [datetime] NOT NULL DEFAULT (GETDATE()),
    [msgRead] [datetime] NULL,
    [msgSentMail] [datetime] NULL,
    [showActionLinks] [bit] NOT NULL DEFAULT (1),
    [deletedByFrom] [bit] NOT NULL DEFAULT (0),
    [deletedByTo] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[ExtendedNotification] (
    [userID] [bigint] NOT NULL,
    [organisationalUnitID] [int] NOT NULL,
    [calendarEntryTypeID] [int] NOT NULL,
    [calendarEntryChangeTypeID] [varchar](20) NOT NULL,
    [sendMail] [bit] NOT NULL DEFAULT (1)
)
GO
-- ---------------------------------------------------------------------------
-- Skills, plugins
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[SkillCategory] (
    [skillCategoryID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [skillCategoryName] [nvarchar](255) NOT NULL
)
GO
CREATE TABLE [dbo].[Skill] (
    [skillID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [skillName] [nvarchar](255) NOT NULL,
    [skillCategoryID] [int] NULL,
    [active] [bit] NOT NULL DEFAULT (1),
    [availability] [int] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[User_has_Skill] (
    [userID] [bigint] NOT NULL,
    [skillID] [int] NOT NULL,
    [skillValue] [int] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[Plugin] (
    [pluginID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [pluginGUID] [nvarchar](50) NOT NULL,
    [name] [nvarchar](255) NULL,
    [version] [nvarchar](50) NULL,
    [type] [int] NOT NULL DEFAULT (0),
    [installCount] [int] NOT NULL DEFAULT (0),
    [autoInstall] [bit] NOT NULL DEFAULT (0),
    [autoUpdate] [bit] NOT NULL DEFAULT (0),
    [url] [nvarchar](max) NULL,
    [description] [nvarchar](max) NULL
)
GO
CREATE TABLE [dbo].[PluginUserConfig] (
    [userID] [bigint] NOT NULL,
    [pluginGUID] [nvarchar](50) NOT NULL,
    [parameter] [nvarchar](255) NOT NULL,
    [value] [nvarchar](max) NULL
)
GO
-- ---------------------------------------------------------------------------
-- Groups, time profiles, logs (also created by the update code when missing)
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[Gruppe] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [bezeichnung] [nvarchar](512) NOT NULL,
    [kommentar] [nvarchar](2048) NOT NULL DEFAULT (''),
    [vFarbe] [int] NULL,
    [hFarbe] [int] NULL,
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [geloescht] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL,
    [typId] [int] NOT NULL DEFAULT (1)
)
GO
CREATE TABLE [dbo].[Gruppe_Kontext] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [gruppeId] [bigint] NOT NULL,
    [kontextTypId] [int] NOT NULL,
    [kontextId] [bigint] NOT NULL,
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [geloescht] [bit] NOT NULL DEFAULT (0),
    [gueltigVon] [datetimeoffset](7) NOT NULL,
    [gueltigBis] [datetimeoffset](7) NULL,
    [vFarbe] [int] NULL,
    [hFarbe] [int] NULL,
    [versatzEnde] [int] NOT NULL DEFAULT (0),
    [prioritaet] [int] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
CREATE TABLE [dbo].[Zeitprofil] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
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
    [arbeitszeit] [bit] NOT NULL DEFAULT (0),
    [prioritaet] [int] NOT NULL DEFAULT (0),
    [vorrangFeiertage] [bit] NOT NULL DEFAULT (0),
    [vorrangSonntag] [bit] NOT NULL DEFAULT (0),
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [geloescht] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
CREATE TABLE [dbo].[TimeLog] (
    [id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL,
    [kontextID] [bigint] NOT NULL,
    [kontextTypID] [bigint] NOT NULL,
    [kategorieID] [int] NOT NULL,
    [content] [nvarchar](4000) NOT NULL DEFAULT (''),
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [DateTime] NULL
)
GO
CREATE TABLE [dbo].[RevKommentare] (
    [id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL,
    [kommentar] nvarchar(2048) NOT NULL,
    [kontextId] [bigint] NOT NULL,
    [kontextTypId] [bigint] NOT NULL,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [DateTime] NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [DateTime] NULL
)
GO
-- ---------------------------------------------------------------------------
-- Time tracking
-- ---------------------------------------------------------------------------
CREATE TABLE [dbo].[TimeSetting] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [kontextTypID] [int] NOT NULL,
    [kontextID] [bigint] NOT NULL,
    [setting] [nvarchar](100) NOT NULL,
    [value] [nvarchar](max) NULL,
    [gueltigVon] [datetimeoffset](7) NOT NULL,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
-- wawiID: the ERP article (isWawiImported = 1), 0 for the types made here; the time type readers read it as bigint, never NULL
CREATE TABLE [dbo].[TimeTableType] (
    [timeTableTypeID] [int] IDENTITY(0,1) NOT NULL PRIMARY KEY,
    [timeTableType] [nvarchar](100) NOT NULL,
    [timeTableType_DE] [nvarchar](100) NULL,
    [isEnabled] [bit] NOT NULL DEFAULT (1),
    [isAbsence] [bit] NOT NULL DEFAULT (0),
    [isOutOfOffice] [bit] NOT NULL DEFAULT (0),
    [isVisible] [bit] NOT NULL DEFAULT (1),
    [isCustom] [bit] NOT NULL DEFAULT (1),
    [foreColor] [int] NULL,
    [backColor] [int] NULL,
    [syncExchange] [bit] NOT NULL DEFAULT (0),
    [sendMail] [bit] NOT NULL DEFAULT (0),
    [wawiID] [bigint] NOT NULL DEFAULT (0),
    [isWawiImported] [bit] NOT NULL DEFAULT (0),
    [artikelnummer] [nvarchar](100) NULL,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[TimeTableProject] (
    [timeTableProjectID] [int] IDENTITY(0,1) NOT NULL PRIMARY KEY,
    [timeTableProject] [nvarchar](100) NOT NULL,
    [timeTableProject_DE] [nvarchar](100) NULL,
    [isEnabled] [bit] NOT NULL DEFAULT (1),
    [isAbsence] [bit] NULL DEFAULT (0),
    [isOutOfOffice] [bit] NULL DEFAULT (0),
    [isVisible] [bit] NOT NULL DEFAULT (1),
    [isCustom] [bit] NULL DEFAULT (1),
    [foreColor] [int] NULL,
    [backColor] [int] NULL,
    [syncExchange] [bit] NOT NULL DEFAULT (0),
    [sendMail] [bit] NOT NULL DEFAULT (0)
)
GO
-- isMehrArtbeit: work beyond the maximum working time approved (1), refused (0) or not decided (NULL)
-- manuallySetBy/manuallySetDate: read by the month report's stamp queries
CREATE TABLE [dbo].[TimeTable] (
    [timestampID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [timeStamp] [datetimeoffset](7) NOT NULL,
    [timeTableTypeID] [int] NOT NULL DEFAULT (0),
    [projectID] [int] NOT NULL DEFAULT (0),
    [isStart] [bit] NOT NULL DEFAULT (1),
    [isDeleted] [bit] NOT NULL DEFAULT (0),
    [isPending] [bit] NOT NULL DEFAULT (0),
    [isValid] [bit] NOT NULL DEFAULT (1),
    [matchID] [bigint] NULL,
    [comment] [nvarchar](1024) NULL,
    [lastActivity] [datetimeoffset](7) NULL,
    [nettoZeitKorrekturTyp] [int] NOT NULL DEFAULT (0),
    [isMehrArtbeit] [bit] NULL,
    [manuallySetBy] [bigint] NULL,
    [manuallySetDate] [datetimeoffset](7) NULL
)
GO
CREATE INDEX [IX_TimeTable_User_Stamp] ON [dbo].[TimeTable] ([userID], [timeStamp])
GO
CREATE TABLE [dbo].[TimeTableActions] (
    [timeTableActionID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [timestampID] [bigint] NOT NULL,
    [actionType] [int] NOT NULL,
    [actionState] [int] NOT NULL DEFAULT (0),
    [actionUserID] [bigint] NOT NULL,
    [actionDateTime] [datetimeoffset](7) NOT NULL,
    [actionDecidedUserID] [bigint] NULL,
    [actionDecidedDateTime] [datetimeoffset](7) NULL,
    [timestampOldValue] [datetimeoffset](7) NULL,
    [timestampNewValue] [datetimeoffset](7) NULL,
    [sourceApplication] [nvarchar](255) NULL,
    [sourceIp] [nvarchar](100) NULL,
    [sourceIpAddress] [nvarchar](100) NULL,
    [sourceDeviceName] [nvarchar](255) NULL,
    [sourceGeretTyp] [nvarchar](50) NULL,
    [comment] [nvarchar](max) NULL
)
GO
CREATE TABLE [dbo].[TimeTableMessage] (
    [messageID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [messageType] [int] NOT NULL,
    [creationDate] [datetimeoffset](7) NOT NULL,
    [urgencyLevel] [int] NOT NULL DEFAULT (0),
    [senderPartyType] [int] NOT NULL DEFAULT (0),
    [senderPartyID] [bigint] NULL,
    [recipientPartyType] [int] NOT NULL DEFAULT (0),
    [recipientPartyID] [bigint] NULL,
    [linkedObjectType] [int] NOT NULL DEFAULT (0),
    [linkedObjectID] [bigint] NULL,
    [linkedObjectDate] [datetimeoffset](7) NULL,
    [linkedObjectFlags] [int] NULL,
    [sentDate] [datetimeoffset](7) NULL,
    [readDate] [datetimeoffset](7) NULL,
    [actedOnDate] [datetimeoffset](7) NULL,
    [obsoletionDate] [datetimeoffset](7) NULL,
    [subjectLine] [nvarchar](max) NULL,
    [messageText] [nvarchar](max) NULL
)
GO
CREATE TABLE [dbo].[TimeTableUserState] (
    [userID] [bigint] NOT NULL PRIMARY KEY,
    [runningProject] [int] NOT NULL DEFAULT (0),
    [isPaused] [bit] NOT NULL DEFAULT (0),
    [pausedType] [int] NULL
)
GO
CREATE TABLE [dbo].[TimeUeberstunden] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [zeitraumVon] [datetime] NOT NULL,
    [zeitraumBis] [datetime] NOT NULL,
    [kontostand] [bigint] NOT NULL DEFAULT (0),
    [abgeschlossenUserID] [bigint] NULL,
    [abgeschlossenAm] [datetimeoffset](7) NULL,
    [verifiziertUserID] [bigint] NULL,
    [verifiziertAm] [datetimeoffset](7) NULL,
    [Verfall] [int] NOT NULL DEFAULT (0),
    [IstVerfallen] [bit] NOT NULL DEFAULT (0),
    [Gekappt] [int] NOT NULL DEFAULT (0),
    [IstGekappt] [bit] NOT NULL DEFAULT (0),
    [VerfallKontoMax] [int] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[TimeUeberstundenSonderkonto] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [zeitraumVon] [datetime] NOT NULL,
    [zeitraumBis] [datetime] NOT NULL,
    [kontostand] [bigint] NOT NULL DEFAULT (0),
    [abgeschlossenUserID] [bigint] NULL,
    [abgeschlossenAm] [datetimeoffset](7) NULL,
    [verifiziertUserID] [bigint] NULL,
    [verifiziertAm] [datetimeoffset](7) NULL,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[TimeUeberstundenMeta] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userId] [bigint] NOT NULL,
    [monat] [datetime] NOT NULL,
    [lcid] [int] NULL,
    [firma] [nvarchar](255) NULL,
    [abteilung] [nvarchar](255) NULL,
    [mitarbeiterName] [nvarchar](255) NULL,
    [personalnummer] [nvarchar](50) NULL,
    [isAbschluss] [bit] NOT NULL DEFAULT (0),
    [abschlussDate] [datetime] NULL,
    [abgeschlossenVon] [bigint] NULL,
    [freigebenAm] [datetime] NULL,
    [freigebenVon] [bigint] NULL,
    [kommentar] [nvarchar](max) NULL,
    [sollAZ] [bigint] NULL,
    [istAZ] [bigint] NULL,
    [pauseZeit] [float] NULL,
    [autoPauseAbzuege] [float] NULL,
    [abwTage] [float] NULL,
    [feiertage] [float] NULL,
    [minusDiffAnrechnen] [bit] NULL,
    [isZuschlagAktiv] [bit] NULL,
    [ueberstundenAkt] [float] NULL,
    [ueberstundenGutsch] [float] NULL,
    [ueberstundenReduz] [float] NULL,
    [ueberstundenAbfeAZ] [float] NULL,
    [ueberstundenAuszAZ] [float] NULL,
    [ueberstundenMax] [float] NULL,
    [ueberstundenGekappt] [float] NULL,
    [ueberstundenIsGekappt] [bit] NULL,
    [ueberstundenVerfall] [float] NULL,
    [ueberstundenIsVerfall] [bit] NULL,
    [ueberstundenktoMax] [float] NULL,
    [ueberstundenktoGekRest] [float] NULL,
    [ueberstundenktoIsGek] [bit] NULL,
    [urlaubJahr] [decimal](18, 2) NULL,
    [urlaubRestVorjahr] [decimal](18, 2) NULL,
    [urlaubSonder] [decimal](18, 2) NULL,
    [urlaubGesamtanspruch] [decimal](18, 2) NULL,
    [urlaubBeantragt] [decimal](18, 2) NULL,
    [urlaubGenehmigtAkt] [decimal](18, 2) NULL,
    [urlaubGenehmigtRest] [decimal](18, 2) NULL,
    [urlaubRest] [decimal](18, 2) NULL,
    [zuschlageBezahlenTax] [float] NULL,
    [zuschlageBezahlenTaxFree] [float] NULL,
    [ausZuschlageTax] [float] NULL,
    [ausZuschlageTaxFree] [float] NULL
)
GO
CREATE TABLE [dbo].[TimeUeberstundenProTag] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [metaId] [bigint] NOT NULL,
    [date] [datetime] NOT NULL,
    [kw] [int] NULL,
    [von] [datetime] NULL,
    [bis] [datetime] NULL,
    [soll] [int] NULL,
    [ist] [int] NULL,
    [autoPause] [bigint] NULL,
    [typeId] [int] NULL,
    [typeText] [nvarchar](255) NULL,
    [anwesenheit] [bit] NULL,
    [anwesenheitDetail] [nvarchar](max) NULL,
    [abwesenheit] [bit] NULL,
    [abwesenheitDetail] [nvarchar](max) NULL,
    [feiertagName] [nvarchar](255) NULL,
    [hinweis] [nvarchar](max) NULL,
    [isKorrektur] [bit] NULL,
    [keineAZ] [bit] NULL,
    [totalGutschrift] [bigint] NULL,
    [totalReduzierung] [bigint] NULL,
    [totalAbgefeiert] [bigint] NULL,
    [totalAusgezahlt] [bigint] NULL
)
GO
CREATE TABLE [dbo].[TimeUeberstundenZuschlage] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [metaId] [bigint] NOT NULL,
    [date] [datetime] NULL,
    [zuschlagComb] [int] NULL,
    [period] [int] NULL,
    [value] [int] NULL,
    [isTaxFree] [bit] NULL
)
GO
CREATE TABLE [dbo].[ZuschlagSettings] (
    [id] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [zuschlagTyp] [int] NOT NULL DEFAULT (0),
    [validFrom] [datetime] NOT NULL,
    [istSamstag] [bit] NOT NULL DEFAULT (0),
    [SamstagZuschlag] [decimal](18, 2) NOT NULL DEFAULT (0),
    [samstagTaxFree] [bit] NOT NULL DEFAULT (0),
    [istSonntag] [bit] NOT NULL DEFAULT (0),
    [SonntagZuschlag] [decimal](18, 2) NOT NULL DEFAULT (0),
    [sonntagTaxFree] [bit] NOT NULL DEFAULT (0),
    [istFeiertag] [bit] NOT NULL DEFAULT (0),
    [FeiertagZuschlag] [decimal](18, 2) NOT NULL DEFAULT (0),
    [feiertagTaxFree] [bit] NOT NULL DEFAULT (0),
    [istNacht] [bit] NOT NULL DEFAULT (0),
    [NachtZuschlag] [decimal](18, 2) NOT NULL DEFAULT (0),
    [nachtTaxFree] [bit] NOT NULL DEFAULT (0),
    [nachtArbeitVon] [int] NOT NULL DEFAULT (0),
    [NachArbeitBis] [int] NOT NULL DEFAULT (0),
    [isDeleted] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[ZuschlagsSaldo] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userId] [bigint] NOT NULL,
    [monat] [datetime] NOT NULL,
    [saldoTax] [int] NOT NULL DEFAULT (0),
    [saldoTaxFree] [int] NOT NULL DEFAULT (0),
    [lastCalc] [datetime] NULL,
    [isDeleted] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[Time_Projekt_User] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [projektId] [int] NOT NULL,
    [userId] [bigint] NOT NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[Time_User_Type] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userId] [bigint] NOT NULL,
    [typeId] [int] NOT NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[TimeTableErrorSettingsEx] (
    [UserID] [bigint] NOT NULL PRIMARY KEY,
    [StartDate] [datetime] NULL,
    [EndDate] [datetime] NULL,
    [LastDate] [datetime] NULL
)
GO
CREATE TABLE [dbo].[TimeTableErrorEx] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ActionInfo] [varchar](max) NULL,
    [ActionToolTip] [varchar](max) NULL,
    [CorrectionBy] [varchar](255) NULL,
    [CorrectionComment] [nvarchar](max) NULL,
    [CorrectionDate] [datetimeoffset](7) NULL,
    [CorrectionInfo] [varchar](max) NULL,
    [CustomerName] [varchar](255) NULL,
    [GroupHeader] [varchar](255) NULL,
    [OrgUnitID] [bigint] NULL,
    [OrgUnitName] [varchar](255) NULL,
    [TimeStamp] [datetimeoffset](7) NULL,
    [TimestampID] [bigint] NULL,
    [TypeName] [varchar](255) NULL,
    [UserID] [bigint] NULL,
    [Monat] [bigint] NULL,
    [IsStart] [bit] NULL,
    [HasErrors] [bit] NULL,
    [Errors] [int] NULL,
    [EmployeeName] [varchar](255) NULL,
    [EntryID] [bigint] NULL,
    [ActionId] [bigint] NULL,
    [ActionState] [int] NULL
)
GO
-- azVon, azBis and pausendauer hold TimeSpan ticks (bigint; no bound: NULL), gueltigVon a datetime, as the time-tracking readers read them
IF OBJECT_ID(N'TimeSettingAutoPausen', 'U') IS NULL
    CREATE TABLE [dbo].[TimeSettingAutoPausen] (
        [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
        [kontextTypID] [int] NOT NULL,
        [kontextID] [bigint] NOT NULL,
        [gruppe] [int] NOT NULL DEFAULT (0),
        [azVon] [bigint] NULL,
        [azBis] [bigint] NULL,
        [pausendauer] [bigint] NOT NULL DEFAULT (0),
        [gueltigVon] [datetime] NOT NULL,
        [deleted] [bit] NOT NULL DEFAULT (0),
        [erstelltUserID] [bigint] NULL,
        [erstelltAm] [datetimeoffset](7) NULL,
        [geaendertUserID] [bigint] NULL,
        [geaendertAm] [datetimeoffset](7) NULL
    )
GO
IF OBJECT_ID(N'TimeSettingAutoWorktime', 'U') IS NULL
    CREATE TABLE [dbo].[TimeSettingAutoWorktime] (
        [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
        [kontextTypID] [int] NOT NULL,
        [kontextID] [bigint] NOT NULL,
        [von] [time](7) NULL,
        [gueltigVon] [datetime] NOT NULL,
        [deleted] [bit] NOT NULL DEFAULT (0),
        [erstelltUserID] [bigint] NULL,
        [erstelltAm] [datetimeoffset](7) NULL,
        [geaendertUserID] [bigint] NULL,
        [geaendertAm] [datetimeoffset](7) NULL
    )
GO
CREATE TABLE [dbo].[TimeKunde] (
    [id] [bigint] IDENTITY(0,1) NOT NULL PRIMARY KEY,
    [bezeichnung] [nvarchar](255) NOT NULL,
    [aktiv] [bit] NOT NULL DEFAULT (1),
    [wawiID] [bigint] NULL,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[Time_Kunde_Projekt] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [kundeId] [bigint] NOT NULL,
    [projektId] [int] NOT NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[Time_Kunde_User] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [kundeId] [bigint] NOT NULL,
    [UserId] [bigint] NOT NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
CREATE TABLE [dbo].[Time_Kunde_Type] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [kundeId] [bigint] NOT NULL,
    [typeId] [int] NOT NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
CREATE TABLE [dbo].[Time_Projekt_Type] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [projektId] [int] NOT NULL,
    [typeId] [int] NOT NULL,
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NOT NULL,
    [erstelltAm] [datetimeoffset](7) NOT NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetime] NULL
)
GO
CREATE TABLE [dbo].[TimeAbrechnung] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userId] [bigint] NOT NULL,
    [kundeId] [bigint] NOT NULL DEFAULT (0),
    [projektId] [int] NOT NULL DEFAULT (0),
    [typeId] [int] NOT NULL DEFAULT (0),
    [timestampIdVon] [bigint] NULL,
    [timestampIdBis] [bigint] NULL,
    [timestampVon] [datetimeoffset](7) NULL,
    [timestampBis] [datetimeoffset](7) NULL,
    [dauer] [bigint] NOT NULL DEFAULT (0),
    [wawiIdKunde] [bigint] NULL,
    [wawiIdArtikel] [bigint] NULL,
    [kommentar] [nvarchar](max) NULL,
    [abgerechnet] [bit] NOT NULL DEFAULT (0),
    [exportiert] [bit] NOT NULL DEFAULT (0),
    [deleted] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
CREATE TABLE [dbo].[TimeUeberstundenEintraege] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [userID] [bigint] NOT NULL,
    [datum] [datetime] NOT NULL,
    [minuten] [bigint] NOT NULL DEFAULT (0),
    [kontoTyp] [int] NOT NULL DEFAULT (0),
    [kommentar] [nvarchar](2048) NOT NULL DEFAULT (''),
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
ALTER TABLE [dbo].[TimeTable] ADD [kundeId] [bigint] NOT NULL DEFAULT (0)
GO
ALTER TABLE [dbo].[TimeTable] ADD [autoWorktime] [bit] NOT NULL DEFAULT (0)
GO
ALTER TABLE [dbo].[TimeTableUserState] ADD [currentKundeID] [bigint] NOT NULL DEFAULT (0)
GO
ALTER TABLE [dbo].[TimeUeberstunden] ADD [aktiv] [bit] NOT NULL DEFAULT (1)
GO
ALTER TABLE [dbo].[TimeUeberstunden] ADD [berVerfahrenAutoPause] [int] NOT NULL DEFAULT (0)
GO
ALTER TABLE [dbo].[TimeUeberstunden] ADD [kommentar] [nvarchar](2048) NOT NULL DEFAULT ('')
GO
ALTER TABLE [dbo].[TimeUeberstundenSonderkonto] ADD [aktiv] [bit] NOT NULL DEFAULT (1)
GO
ALTER TABLE [dbo].[TimeUeberstundenSonderkonto] ADD [berVerfahrenAutoPause] [int] NOT NULL DEFAULT (0)
GO
ALTER TABLE [dbo].[TimeUeberstundenSonderkonto] ADD [kommentar] [nvarchar](2048) NOT NULL DEFAULT ('')
GO
ALTER TABLE [dbo].[TimeUeberstundenEintraege] ADD [zeitTyp] [int] NOT NULL DEFAULT (20)
GO
ALTER TABLE [dbo].[TimeUeberstundenEintraege] ADD [calendarEntryId] [bigint] NULL
GO
ALTER TABLE [dbo].[TimeUeberstundenEintraege] ADD [korrektur] [int] NOT NULL DEFAULT (0)
GO
CREATE TABLE [dbo].[TimeShadowUeberstunden] (
    [id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL,
    [userID] [bigint] NOT NULL,
    [zeitraumVon] [DateTime] NOT NULL,
    [zeitraumBis] [DateTime] NOT NULL,
    [kontostand] [bigint] NOT NULL DEFAULT ((0)),
    [needRecalculation] [bit] NOT NULL DEFAULT (0),
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [DateTime] NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [DateTime] NULL,
    [aktiv] [bit] NOT NULL DEFAULT (1)
)
GO
-- ---------------------------------------------------------------------------
-- Functions and stored procedures
-- ---------------------------------------------------------------------------
CREATE FUNCTION [dbo].[SplitToVarcharTable]
(
    @list NVARCHAR(MAX),
    @delimiter NVARCHAR(10)
)
RETURNS @result TABLE (pos INT, value NVARCHAR(4000))
AS
BEGIN
    -- splits @list at every @delimiter; keeps empty items and their order (pos 1, 2, ...)
    DECLARE @pos INT
    DECLARE @next INT
    DECLARE @n INT
    IF @list IS NULL RETURN
    SET @pos = 1
    SET @n = 1
    SET @next = CHARINDEX(@delimiter, @list, @pos)
    WHILE @next > 0
    BEGIN
        INSERT INTO @result (pos, value) VALUES (@n, SUBSTRING(@list, @pos, @next - @pos))
        SET @n = @n + 1
        SET @pos = @next + LEN(@delimiter)
        SET @next = CHARINDEX(@delimiter, @list, @pos)
    END
    INSERT INTO @result (pos, value) VALUES (@n, SUBSTRING(@list, @pos, LEN(@list) - @pos + 1))
    RETURN
END
GO
CREATE PROCEDURE [dbo].[SetGlobalParameter]
    @parameter NVARCHAR(100),
    @value NVARCHAR(MAX)
AS
BEGIN
    IF EXISTS (SELECT 1 FROM GlobalParameter WHERE parameter = @parameter)
        UPDATE GlobalParameter SET value = @value WHERE parameter = @parameter
    ELSE
        INSERT INTO GlobalParameter (parameter, value) VALUES (@parameter, @value)
END
GO
-- the desktop client's connect check runs it to tell the program's database from others
CREATE PROCEDURE [dbo].[GetGlobalParameter]
    @parameter NVARCHAR(100)
AS
BEGIN
    SELECT value FROM GlobalParameter WHERE parameter = @parameter
END
GO
CREATE PROCEDURE [dbo].[GetCalendarEntryTypes]
    @lang NVARCHAR(3)
AS
BEGIN
    SELECT t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntryType AS t
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    ORDER BY t.sortingNumber, t.calendarEntryTypeID
END
GO
CREATE PROCEDURE [dbo].[SetCalendarEntryType]
    @calendarEntryTypeID INT,
    @calendarEntryType NVARCHAR(100),
    @calendarEntryClassID VARCHAR(20),
    @calendarEntryCollisionTypeID VARCHAR(10),
    @isAbsence BIT,
    @visible BIT,
    @planMode BIT,
    @multipleApproval BIT,
    @fullAssistantRights BIT,
    @outOfOfficeEmail BIT,
    @doExchangeEntry BIT,
    @chargeValue FLOAT,
    @foreColor INT,
    @backColor INT,
    @calendarEntryDayTypeID VARCHAR(10),
    @dayValue FLOAT,
    @hourValue FLOAT,
    @shortName NVARCHAR(10) = NULL,
    @sendMail BIT = 1,
    @requestMode BIT = 1,
    @approvalRequired BIT = 1,
    @ignoreVisibleALTA BIT = 0,
    @sortingNumber INT = 0
AS
BEGIN
    IF @calendarEntryTypeID IS NULL OR @calendarEntryTypeID <= 0
    BEGIN
        INSERT INTO CalendarEntryType
        (calendarEntryType, calendarEntryClassID, calendarEntryCollisionTypeID, isAbsence, visible, planMode,
         multipleApproval, fullAssistantRights, outOfOfficeEmail, doExchangeEntry, chargeValue, foreColor, backColor,
         calendarEntryDayTypeID, dayValue, hourValue, shortName, sendEmail, requestMode, approvalRequired,
         ignoreVisibleALTA, sortingNumber, isCustom)
        VALUES
        (@calendarEntryType, @calendarEntryClassID, ISNULL(@calendarEntryCollisionTypeID, 'NONE'), @isAbsence, @visible, @planMode,
         @multipleApproval, @fullAssistantRights, @outOfOfficeEmail, @doExchangeEntry, @chargeValue, @foreColor, @backColor,
         @calendarEntryDayTypeID, @dayValue, @hourValue, @shortName, @sendMail, @requestMode, @approvalRequired,
         @ignoreVisibleALTA, @sortingNumber, 1)
        SET @calendarEntryTypeID = SCOPE_IDENTITY()
    END
    ELSE
    BEGIN
        UPDATE CalendarEntryType SET
            calendarEntryType = @calendarEntryType, calendarEntryClassID = @calendarEntryClassID,
            calendarEntryCollisionTypeID = ISNULL(@calendarEntryCollisionTypeID, 'NONE'), isAbsence = @isAbsence,
            visible = @visible, planMode = @planMode, multipleApproval = @multipleApproval,
            fullAssistantRights = @fullAssistantRights, outOfOfficeEmail = @outOfOfficeEmail,
            doExchangeEntry = @doExchangeEntry, chargeValue = @chargeValue, foreColor = @foreColor,
            backColor = @backColor, calendarEntryDayTypeID = @calendarEntryDayTypeID, dayValue = @dayValue,
            hourValue = @hourValue, shortName = @shortName, sendEmail = @sendMail, requestMode = @requestMode,
            approvalRequired = @approvalRequired, ignoreVisibleALTA = @ignoreVisibleALTA, sortingNumber = @sortingNumber
        WHERE calendarEntryTypeID = @calendarEntryTypeID
    END
    SELECT @calendarEntryTypeID AS calendarEntryTypeID
END
GO
CREATE PROCEDURE [dbo].[SetCalendarEntryTypeV4]
    @calendarEntryTypeID INT,
    @calendarEntryType NVARCHAR(100),
    @calendarEntryClassID VARCHAR(20),
    @calendarEntryCollisionTypeID VARCHAR(10),
    @isAbsence BIT,
    @visible BIT,
    @planMode BIT,
    @multipleApproval BIT,
    @fullAssistantRights BIT,
    @outOfOfficeEmail BIT,
    @doExchangeEntry BIT,
    @chargeValue FLOAT,
    @foreColor INT,
    @backColor INT,
    @calendarEntryDayTypeID VARCHAR(10),
    @dayValue FLOAT,
    @hourValue FLOAT,
    @shortName NVARCHAR(10),
    @sendMail BIT,
    @requestMode BIT,
    @approvalRequired BIT,
    @ignoreVisibleALTA BIT,
    @sortingNumber INT,
    @prioritaet INT,
    @isStellvertreterAktiviert BIT,
    @istVerfuegbar BIT,
    @deputyActivation INT,
    @defaultStatus VARCHAR(20),
    @sollZeit INT,
    @isCommentVisible BIT,
    @limitValue DECIMAL(18, 2) = NULL,
    @limitType INT,
    @notificationType INT,
    @workdayRate DECIMAL(18, 4) = NULL,
    @noWorkdayRate DECIMAL(18, 4) = NULL
AS
BEGIN
    IF @calendarEntryTypeID IS NULL OR @calendarEntryTypeID <= 0
    BEGIN
        INSERT INTO CalendarEntryType
        (calendarEntryType, calendarEntryClassID, calendarEntryCollisionTypeID, isAbsence, visible, planMode,
         multipleApproval, fullAssistantRights, outOfOfficeEmail, doExchangeEntry, chargeValue, foreColor, backColor,
         calendarEntryDayTypeID, dayValue, hourValue, shortName, sendEmail, requestMode, approvalRequired,
         ignoreVisibleALTA, sortingNumber, prioritaet, isStellvertreterAktiviert, istVerfuegbar, deputyActivation,
         defaultStatus, sollZeit, isCommentVisible, limitPossible, limitValue, limitType, notificationType,
         workdayRate, noWorkdayRate, isCustom)
        VALUES
        (@calendarEntryType, @calendarEntryClassID, ISNULL(@calendarEntryCollisionTypeID, 'NONE'), @isAbsence, @visible, @planMode,
         @multipleApproval, @fullAssistantRights, @outOfOfficeEmail, @doExchangeEntry, @chargeValue, @foreColor, @backColor,
         @calendarEntryDayTypeID, @dayValue, @hourValue, @shortName, @sendMail, @requestMode, @approvalRequired,
         @ignoreVisibleALTA, @sortingNumber, @prioritaet, @isStellvertreterAktiviert, @istVerfuegbar, @deputyActivation,
         ISNULL(@defaultStatus, 'APPLICATION'), @sollZeit, @isCommentVisible,
         CASE WHEN ISNULL(@limitType, 0) > 0 THEN 1 ELSE 0 END, ISNULL(@limitValue, 0), ISNULL(@limitType, 0),
         ISNULL(@notificationType, 0), @workdayRate, @noWorkdayRate, 1)
        SET @calendarEntryTypeID = SCOPE_IDENTITY()
    END
    ELSE
    BEGIN
        UPDATE CalendarEntryType SET
            calendarEntryType = @calendarEntryType, calendarEntryClassID = @calendarEntryClassID,
            calendarEntryCollisionTypeID = ISNULL(@calendarEntryCollisionTypeID, 'NONE'), isAbsence = @isAbsence,
            visible = @visible, planMode = @planMode, multipleApproval = @multipleApproval,
            fullAssistantRights = @fullAssistantRights, outOfOfficeEmail = @outOfOfficeEmail,
            doExchangeEntry = @doExchangeEntry, chargeValue = @chargeValue, foreColor = @foreColor,
            backColor = @backColor, calendarEntryDayTypeID = @calendarEntryDayTypeID, dayValue = @dayValue,
            hourValue = @hourValue, shortName = @shortName, sendEmail = @sendMail, requestMode = @requestMode,
            approvalRequired = @approvalRequired, ignoreVisibleALTA = @ignoreVisibleALTA,
            sortingNumber = @sortingNumber, prioritaet = @prioritaet,
            isStellvertreterAktiviert = @isStellvertreterAktiviert, istVerfuegbar = @istVerfuegbar,
            deputyActivation = @deputyActivation, defaultStatus = ISNULL(@defaultStatus, 'APPLICATION'),
            sollZeit = @sollZeit, isCommentVisible = @isCommentVisible,
            limitPossible = CASE WHEN ISNULL(@limitType, 0) > 0 THEN 1 ELSE 0 END,
            limitValue = ISNULL(@limitValue, 0), limitType = ISNULL(@limitType, 0),
            notificationType = ISNULL(@notificationType, 0), workdayRate = @workdayRate, noWorkdayRate = @noWorkdayRate
        WHERE calendarEntryTypeID = @calendarEntryTypeID
    END
    SELECT CAST(@calendarEntryTypeID AS INT) AS calendarEntryTypeID
END
GO
CREATE PROCEDURE [dbo].[GetCalendarEntryByID]
    @lang NVARCHAR(3),
    @calendarEntryID BIGINT
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    JOIN CalendarEntryChange AS c ON c.calendarEntryID = e.calendarEntryID
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    AND e.calendarEntryID = @calendarEntryID
    ORDER BY e.calendarEntryID, c.changeDateTime ASC, c.calendarEntryChangeID ASC
END
GO
CREATE PROCEDURE [dbo].[GetCalendarEntriesOfUsers]
    @lang NVARCHAR(3),
    @userIDs NVARCHAR(MAX),
    @startDate DATETIME,
    @endDate DATETIME,
    @getInvisible BIT = 1
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        -- the entry readers take the rates as numbers: a type without a rate gives 0
        ISNULL(t.workdayRate, 0) AS workdayRate, ISNULL(t.noWorkdayRate, 0) AS noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    -- one row per entry: its newest shown change (the readers build one entry from each row)
    JOIN CalendarEntryChange AS c ON c.calendarEntryChangeID = (
        SELECT TOP 1 c2.calendarEntryChangeID FROM CalendarEntryChange AS c2
        JOIN CalendarEntryChangeType AS ct2 ON ct2.calendarEntryChangeTypeID = c2.calendarEntryChangeTypeID
        WHERE c2.calendarEntryID = e.calendarEntryID AND ct2.displayPriority IS NOT NULL
        ORDER BY c2.changeDateTime DESC, c2.calendarEntryChangeID DESC)
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    AND e.userID IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@userIDs, ';') AS s WHERE LEN(s.value) > 0)
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    AND (@getInvisible = 1 OR e.visible = 1)
    ORDER BY e.calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[GetCalendarEntriesOfDeputies]
    @lang NVARCHAR(3),
    @deputyIDs NVARCHAR(MAX),
    @startDate DATETIME,
    @endDate DATETIME,
    @getInvisible BIT = 1
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    -- one row per entry: its newest shown change (the readers build one entry from each row)
    JOIN CalendarEntryChange AS c ON c.calendarEntryChangeID = (
        SELECT TOP 1 c2.calendarEntryChangeID FROM CalendarEntryChange AS c2
        JOIN CalendarEntryChangeType AS ct2 ON ct2.calendarEntryChangeTypeID = c2.calendarEntryChangeTypeID
        WHERE c2.calendarEntryID = e.calendarEntryID AND ct2.displayPriority IS NOT NULL
        ORDER BY c2.changeDateTime DESC, c2.calendarEntryChangeID DESC)
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    AND (e.deputyID IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@deputyIDs, ';') AS s WHERE LEN(s.value) > 0)
      OR e.deputy2Id IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@deputyIDs, ';') AS s WHERE LEN(s.value) > 0)
      OR e.deputy3Id IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@deputyIDs, ';') AS s WHERE LEN(s.value) > 0)
      OR e.deputy4Id IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@deputyIDs, ';') AS s WHERE LEN(s.value) > 0)
      OR e.deputy5Id IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@deputyIDs, ';') AS s WHERE LEN(s.value) > 0))
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    AND (@getInvisible = 1 OR e.visible = 1)
    ORDER BY e.calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[GetCalendarEntriesByTypeList]
    @lang NVARCHAR(3),
    @calendarEntryTypeIDs NVARCHAR(MAX),
    @startDate DATETIME,
    @endDate DATETIME
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    -- one row per entry: its newest shown change (the readers build one entry from each row)
    JOIN CalendarEntryChange AS c ON c.calendarEntryChangeID = (
        SELECT TOP 1 c2.calendarEntryChangeID FROM CalendarEntryChange AS c2
        JOIN CalendarEntryChangeType AS ct2 ON ct2.calendarEntryChangeTypeID = c2.calendarEntryChangeTypeID
        WHERE c2.calendarEntryID = e.calendarEntryID AND ct2.displayPriority IS NOT NULL
        ORDER BY c2.changeDateTime DESC, c2.calendarEntryChangeID DESC)
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    AND e.calendarEntryTypeID IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@calendarEntryTypeIDs, ';') AS s WHERE LEN(s.value) > 0)
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    AND e.visible = 1
    ORDER BY e.calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[GetEntriesForCurrentView]
    @lang NVARCHAR(3),
    @userIDs NVARCHAR(MAX),
    @startDate DATETIME,
    @endDate DATETIME,
    @loggedUserID BIGINT = 0,
    @getInvisible BIT = 1
AS
BEGIN
    -- entries of the listed users plus the entries in which the logged user is a deputy
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    -- one row per entry: its newest shown change (the readers build one entry from each row)
    JOIN CalendarEntryChange AS c ON c.calendarEntryChangeID = (
        SELECT TOP 1 c2.calendarEntryChangeID FROM CalendarEntryChange AS c2
        JOIN CalendarEntryChangeType AS ct2 ON ct2.calendarEntryChangeTypeID = c2.calendarEntryChangeTypeID
        WHERE c2.calendarEntryID = e.calendarEntryID AND ct2.displayPriority IS NOT NULL
        ORDER BY c2.changeDateTime DESC, c2.calendarEntryChangeID DESC)
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    -- pending only: the newest status still awaits a decision
    AND c.calendarEntryChangeTypeID IN ('APPLICATION','PARTIALAPPROVAL','DEPUTYAPPROVAL','CANCELAPPLICATION')
    AND (e.userID IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@userIDs, ';') AS s WHERE LEN(s.value) > 0)
      OR (@loggedUserID > 0 AND (e.deputyID = @loggedUserID OR e.deputy2Id = @loggedUserID
          OR e.deputy3Id = @loggedUserID OR e.deputy4Id = @loggedUserID OR e.deputy5Id = @loggedUserID)))
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    AND (@getInvisible = 1 OR e.visible = 1)
    ORDER BY e.calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[GetEntriesForCurrentViewForAllUsers]
    @lang NVARCHAR(3),
    @startDate DATETIME,
    @endDate DATETIME,
    @getInvisible BIT = 1
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    -- one row per entry: its newest shown change (the readers build one entry from each row)
    JOIN CalendarEntryChange AS c ON c.calendarEntryChangeID = (
        SELECT TOP 1 c2.calendarEntryChangeID FROM CalendarEntryChange AS c2
        JOIN CalendarEntryChangeType AS ct2 ON ct2.calendarEntryChangeTypeID = c2.calendarEntryChangeTypeID
        WHERE c2.calendarEntryID = e.calendarEntryID AND ct2.displayPriority IS NOT NULL
        ORDER BY c2.changeDateTime DESC, c2.calendarEntryChangeID DESC)
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    AND (@getInvisible = 1 OR e.visible = 1)
    ORDER BY e.calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[GetOvertimeEntriesOfUser]
    @lang NVARCHAR(3),
    @userID BIGINT,
    @startDate DATETIME,
    @endDate DATETIME
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    -- one row per entry: its newest shown change (the readers build one entry from each row)
    JOIN CalendarEntryChange AS c ON c.calendarEntryChangeID = (
        SELECT TOP 1 c2.calendarEntryChangeID FROM CalendarEntryChange AS c2
        JOIN CalendarEntryChangeType AS ct2 ON ct2.calendarEntryChangeTypeID = c2.calendarEntryChangeTypeID
        WHERE c2.calendarEntryID = e.calendarEntryID AND ct2.displayPriority IS NOT NULL
        ORDER BY c2.changeDateTime DESC, c2.calendarEntryChangeID DESC)
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    AND e.userID = @userID
    AND e.overTimeMinutes <> 0
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    ORDER BY e.calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[GetOvertimeEntriesOfUsers]
    @lang NVARCHAR(3),
    @userIDs NVARCHAR(MAX),
    @startDate DATETIME,
    @endDate DATETIME
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    -- one row per entry: its newest shown change (the readers build one entry from each row)
    JOIN CalendarEntryChange AS c ON c.calendarEntryChangeID = (
        SELECT TOP 1 c2.calendarEntryChangeID FROM CalendarEntryChange AS c2
        JOIN CalendarEntryChangeType AS ct2 ON ct2.calendarEntryChangeTypeID = c2.calendarEntryChangeTypeID
        WHERE c2.calendarEntryID = e.calendarEntryID AND ct2.displayPriority IS NOT NULL
        ORDER BY c2.changeDateTime DESC, c2.calendarEntryChangeID DESC)
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    WHERE ct.displayPriority IS NOT NULL
    AND e.userID IN (SELECT CAST(s.value AS BIGINT) FROM dbo.SplitToVarcharTable(@userIDs, ';') AS s WHERE LEN(s.value) > 0)
    AND e.overTimeMinutes <> 0
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    ORDER BY e.calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[GetReportsCalendarEntry]
    @lang NVARCHAR(3),
    @startDate DATETIME,
    @endDate DATETIME
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled,
        u.surname, u.firstname, u.personalNumber,
        ou.organisationalUnitID, ou.organisationalUnitName
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    JOIN CalendarEntryChange AS c ON c.calendarEntryID = e.calendarEntryID
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    JOIN [User] AS u ON u.userID = e.userID
    LEFT JOIN OrganisationalUnit_has_User AS ouu ON ouu.userID = u.userID AND ouu.unitUserTypeID = 'NORMAL'
    LEFT JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE ct.displayPriority IS NOT NULL
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    AND e.visible = 1
    ORDER BY e.calendarEntryID, c.changeDateTime ASC, c.calendarEntryChangeID ASC
END
GO
CREATE PROCEDURE [dbo].[GetReportsCalendarEntriesOfUser]
    @lang NVARCHAR(3),
    @userID BIGINT,
    @startDate DATETIME,
    @endDate DATETIME
AS
BEGIN
    SELECT e.calendarEntryID, e.userID, e.entryStart, e.entryEnd, e.entryTimeStamp,
        e.caption, e.comment, e.[enabled], e.visible AS entryVisible,
        e.deputyID, e.deputy2Id, e.deputy3Id, e.deputy4Id, e.deputy5Id,
        e.status1, e.status2, e.status3, e.status4, e.status5,
        e.approveCount, e.groupId, e.serialCalendarEntryID, e.overTimeMinutes, e.isOverTimeCustom,
        e.subtractedFromZE, e.StartNachmittag, e.EndVormittag, e.leaveChargeInDays,
        e.calculatedChargeInDays, e.valid, e.useDays,
        e.calendarEntryDayTimeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(edt.calendarEntryDayTime_DE, edt.calendarEntryDayTime) ELSE edt.calendarEntryDayTime END, e.calendarEntryDayTimeID) AS calendarEntryDayTime,
        c.changerUserID, c.changeDateTime, c.calendarEntryChangeTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(ct.calendarEntryChangeType_DE, ct.calendarEntryChangeType) ELSE ct.calendarEntryChangeType END AS calendarEntryChangeType,
        c.changeGuid,
        t.calendarEntryTypeID,
        CASE WHEN @lang = 'de' THEN ISNULL(t.calendarEntryType_DE, t.calendarEntryType) ELSE t.calendarEntryType END AS calendarEntryType,
        t.calendarEntryClassID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(cl.calendarEntryClass_DE, cl.calendarEntryClass) ELSE cl.calendarEntryClass END, t.calendarEntryClassID) AS calendarEntryClass,
        t.calendarEntryCollisionTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(co.calendarEntryCollision_DE, co.calendarEntryCollision) ELSE co.calendarEntryCollision END, t.calendarEntryCollisionTypeID) AS calendarEntryCollision,
        t.isAbsence, t.visible, t.planMode, t.multipleApproval, t.fullAssistantRights,
        t.outOfOfficeEmail, t.doExchangeEntry, t.chargeValue, t.foreColor, t.backColor,
        t.calendarEntryDayTypeID,
        ISNULL(CASE WHEN @lang = 'de' THEN ISNULL(dty.calendarEntryDayType_DE, dty.calendarEntryDayType) ELSE dty.calendarEntryDayType END, t.calendarEntryDayTypeID) AS calendarEntryDayType,
        t.dayValue, t.hourValue, t.isCustom, t.visibleInApp, t.shortName, t.sendEmail,
        t.requestMode, t.approvalRequired, t.ignoreVisibleALTA, t.sortingNumber, t.prioritaet,
        t.isStellvertreterAktiviert, t.deputyActivation, t.defaultStatus, t.isDeleted, t.istVerfuegbar,
        t.isCommentVisible, t.limitPossible, t.limitValue, t.limitType, t.notificationType,
        t.workdayRate, t.noWorkdayRate, t.sollZeit,
        t.calculatedChargeInDays AS typeCalculatedChargeInDays,
        t.cancelApplication, t.cancelExecution, t.deputyVacationApprovalEnabled,
        u.surname, u.firstname, u.personalNumber,
        ou.organisationalUnitID, ou.organisationalUnitName
    FROM CalendarEntry AS e
    JOIN CalendarEntryType AS t ON t.calendarEntryTypeID = e.calendarEntryTypeID
    LEFT JOIN CalendarEntryClass AS cl ON cl.calendarEntryClassID = t.calendarEntryClassID
    LEFT JOIN CalendarEntryDayType AS dty ON dty.calendarEntryDayTypeID = t.calendarEntryDayTypeID
    LEFT JOIN CalendarEntryCollisionType AS co ON co.calendarEntryCollisionTypeID = t.calendarEntryCollisionTypeID
    LEFT JOIN CalendarEntryDayTime AS edt ON edt.calendarEntryDayTimeID = e.calendarEntryDayTimeID
    JOIN CalendarEntryChange AS c ON c.calendarEntryID = e.calendarEntryID
    JOIN CalendarEntryChangeType AS ct ON ct.calendarEntryChangeTypeID = c.calendarEntryChangeTypeID
    JOIN [User] AS u ON u.userID = e.userID
    LEFT JOIN OrganisationalUnit_has_User AS ouu ON ouu.userID = u.userID AND ouu.unitUserTypeID = 'NORMAL'
    LEFT JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE ct.displayPriority IS NOT NULL
    AND e.userID = @userID
    AND e.entryStart <= @endDate AND e.entryEnd >= @startDate
    AND e.visible = 1
    ORDER BY e.calendarEntryID, c.changeDateTime ASC, c.calendarEntryChangeID ASC
END
GO
CREATE PROCEDURE [dbo].[SetCalendarEntry]
    @calendarEntryID BIGINT,
    @userID BIGINT,
    @entryStart DATETIME,
    @entryEnd DATETIME,
    @caption NVARCHAR(255),
    @calendarEntryTypeID INT,
    @visible BIT = 1,
    @changerUserID BIGINT,
    @calendarEntryChangeTypeID VARCHAR(20),
    @deputyID BIGINT = 0,
    @calendarEntryDayTimeID VARCHAR(10) = 'ALL_DAY',
    @overTimeMinutes INT = 0,
    @comment NVARCHAR(MAX) = NULL,
    @approveCount INT = 0,
    @StartNachmittag INT = 0,
    @EndVormittag INT = 0,
    @deputy2Id BIGINT = 0,
    @deputy3Id BIGINT = 0,
    @deputy4Id BIGINT = 0,
    @deputy5Id BIGINT = 0,
    @isOverTimeCustom BIT = 0,
    @groupId BIGINT = NULL,
    @subtractedFromZE BIT = 0
AS
BEGIN
    DECLARE @stamp DATETIME
    DECLARE @leaveChargeInDays FLOAT
    DECLARE @isAbsence BIT
    SET @stamp = GETDATE()
    SET @leaveChargeInDays = 0
    SET @isAbsence = 0
    IF @calendarEntryID IS NULL SET @calendarEntryID = 0
    IF @calendarEntryID = 0 SET @calendarEntryChangeTypeID = 'CREATE'
    IF @calendarEntryDayTimeID IS NULL SET @calendarEntryDayTimeID = 'ALL_DAY'
    SELECT @isAbsence = isAbsence, @leaveChargeInDays = dayValue
    FROM CalendarEntryType WHERE calendarEntryTypeID = @calendarEntryTypeID
    IF @isAbsence = 1 SET @leaveChargeInDays = @leaveChargeInDays * (-1)
    IF @calendarEntryID = 0
    BEGIN
        INSERT INTO CalendarEntry
        (userID, entryStart, entryEnd, entryTimeStamp, caption, calendarEntryTypeID, visible,
         deputyID, deputy2Id, deputy3Id, deputy4Id, deputy5Id, calendarEntryDayTimeID, leaveChargeInDays,
         overTimeMinutes, isOverTimeCustom, comment, approveCount, StartNachmittag, EndVormittag, groupId, subtractedFromZE)
        VALUES
        (@userID, @entryStart, @entryEnd, @stamp, @caption, @calendarEntryTypeID, ISNULL(@visible, 1),
         NULLIF(@deputyID, 0), NULLIF(@deputy2Id, 0), NULLIF(@deputy3Id, 0), NULLIF(@deputy4Id, 0), NULLIF(@deputy5Id, 0),
         @calendarEntryDayTimeID, @leaveChargeInDays, ISNULL(@overTimeMinutes, 0), ISNULL(@isOverTimeCustom, 0), @comment,
         ISNULL(@approveCount, 0), ISNULL(@StartNachmittag, 0), ISNULL(@EndVormittag, 0), @groupId, ISNULL(@subtractedFromZE, 0))
        SET @calendarEntryID = SCOPE_IDENTITY()
    END
    ELSE IF @calendarEntryChangeTypeID <> 'VIEW'
    BEGIN
        UPDATE CalendarEntry SET
            userID = @userID, entryStart = @entryStart, entryEnd = @entryEnd, caption = @caption,
            calendarEntryTypeID = @calendarEntryTypeID, visible = ISNULL(@visible, 1),
            deputyID = NULLIF(@deputyID, 0), deputy2Id = NULLIF(@deputy2Id, 0), deputy3Id = NULLIF(@deputy3Id, 0),
            deputy4Id = NULLIF(@deputy4Id, 0), deputy5Id = NULLIF(@deputy5Id, 0),
            calendarEntryDayTimeID = @calendarEntryDayTimeID, leaveChargeInDays = @leaveChargeInDays,
            overTimeMinutes = ISNULL(@overTimeMinutes, 0), isOverTimeCustom = ISNULL(@isOverTimeCustom, 0),
            comment = @comment, approveCount = ISNULL(@approveCount, 0),
            StartNachmittag = ISNULL(@StartNachmittag, 0), EndVormittag = ISNULL(@EndVormittag, 0),
            groupId = ISNULL(@groupId, groupId), subtractedFromZE = ISNULL(@subtractedFromZE, subtractedFromZE),
            synchronized = 0
        WHERE calendarEntryID = @calendarEntryID
    END
    INSERT INTO CalendarEntryChange (changerUserID, calendarEntryID, changeDateTime, calendarEntryChangeTypeID)
    VALUES (@changerUserID, @calendarEntryID, @stamp, @calendarEntryChangeTypeID)
    SELECT @calendarEntryID AS calendarEntryID, @leaveChargeInDays AS leaveChargeInDays
END
GO
CREATE PROCEDURE [dbo].[GetUser]
    @userID BIGINT,
    @lang NVARCHAR(3) = 'de',
    @unitUserTypeID VARCHAR(20) = 'NORMAL'
AS
BEGIN
    SELECT u.userID, u.surname, u.firstname, u.middlename, u.email, u.position, u.loginName,
        u.loginPassword, u.ntsid, u.isoCardId, u.genderValue, u.personalNumber, u.birthday,
        u.entryDate, u.retirementDate, u.visible, u.appVisible, u.memo, u.exchangeAddress,
        u.defaultDeputyID, u.defaultDeputy2ID, u.defaultDeputy3ID, u.defaultDeputy4ID, u.defaultDeputy5ID,
        u.exclusionUserID, u.userDefinedApproval, u.entryApprovalCount, u.SubstitutionRequired,
        u.SubstitutionLimit, u.SubstitutionLimitAction, u.obligatorySubstitutes, u.teilAbzug,
        u.exchangeSyncOwnInPersonal, u.exchangeSyncMembersInPersonal, u.exchangeSyncOwnInPublic,
        u.StellvertreterGruppe,
        CASE WHEN LEN(ISNULL(u.loginPassword, '')) > 0 OR LEN(ISNULL(u.ntsid, '')) > 0 OR ISNULL(u.isoCardId, 0) > 0 THEN 1 ELSE 0 END AS hasLogin,
        ou.organisationalUnitID, ou.organisationalUnitName, ou.exchangeCalendar, ou.foreColor, ou.backColor,
        ouu.unitUserLevelID, ouu.unitUserTypeID, ouu.priority,
        ou.organisationalUnitID AS origUnitID, ou.organisationalUnitName AS origUnitName
    FROM [User] AS u
    LEFT JOIN OrganisationalUnit_has_User AS ouu ON ouu.userID = u.userID AND ouu.unitUserTypeID = ISNULL(@unitUserTypeID, 'NORMAL')
    LEFT JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE u.userID = @userID
END
GO
CREATE PROCEDURE [dbo].[GetUserByLoginData]
    @lang NVARCHAR(3),
    @userID BIGINT
AS
BEGIN
    SELECT u.userID, u.surname, u.firstname, u.middlename, u.email, u.position, u.loginName,
        u.loginPassword, u.ntsid, u.isoCardId, u.genderValue, u.personalNumber, u.birthday,
        u.entryDate, u.retirementDate, u.visible, u.appVisible, u.memo, u.exchangeAddress,
        u.defaultDeputyID, u.defaultDeputy2ID, u.defaultDeputy3ID, u.defaultDeputy4ID, u.defaultDeputy5ID,
        u.exclusionUserID, u.userDefinedApproval, u.entryApprovalCount, u.SubstitutionRequired,
        u.SubstitutionLimit, u.SubstitutionLimitAction, u.obligatorySubstitutes, u.teilAbzug,
        u.exchangeSyncOwnInPersonal, u.exchangeSyncMembersInPersonal, u.exchangeSyncOwnInPublic,
        u.StellvertreterGruppe,
        CASE WHEN LEN(ISNULL(u.loginPassword, '')) > 0 OR LEN(ISNULL(u.ntsid, '')) > 0 OR ISNULL(u.isoCardId, 0) > 0 THEN 1 ELSE 0 END AS hasLogin,
        ou.organisationalUnitID, ou.organisationalUnitName, ou.exchangeCalendar, ou.foreColor, ou.backColor,
        ouu.unitUserLevelID, ouu.unitUserTypeID, ouu.priority,
        ou.organisationalUnitID AS origUnitID, ou.organisationalUnitName AS origUnitName
    FROM [User] AS u
    LEFT JOIN OrganisationalUnit_has_User AS ouu ON ouu.userID = u.userID AND ouu.unitUserTypeID = 'NORMAL'
    LEFT JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE u.userID = @userID AND u.visible = 1
END
GO
CREATE PROCEDURE [dbo].[GetUserList]
    @lang NVARCHAR(3),
    @organisationalUnitID INT = -1,
    @unitUserLevelID INT = 0,
    @unitUserTypeID VARCHAR(20) = NULL,
    @appVisible BIT = NULL
AS
BEGIN
    -- @organisationalUnitID -1: all units; @unitUserLevelID 0: every level; @unitUserTypeID NULL: NORMAL and ALIAS
    SELECT u.userID, u.surname, u.firstname, u.middlename, u.email, u.position, u.loginName,
        u.loginPassword, u.ntsid, u.isoCardId, u.genderValue, u.personalNumber, u.birthday,
        u.entryDate, u.retirementDate, u.visible, u.appVisible, u.memo, u.exchangeAddress,
        u.defaultDeputyID, u.defaultDeputy2ID, u.defaultDeputy3ID, u.defaultDeputy4ID, u.defaultDeputy5ID,
        u.exclusionUserID, u.userDefinedApproval, u.entryApprovalCount, u.SubstitutionRequired,
        u.SubstitutionLimit, u.SubstitutionLimitAction, u.obligatorySubstitutes, u.teilAbzug,
        u.exchangeSyncOwnInPersonal, u.exchangeSyncMembersInPersonal, u.exchangeSyncOwnInPublic,
        u.StellvertreterGruppe,
        CASE WHEN LEN(ISNULL(u.loginPassword, '')) > 0 OR LEN(ISNULL(u.ntsid, '')) > 0 OR ISNULL(u.isoCardId, 0) > 0 THEN 1 ELSE 0 END AS hasLogin,
        ou.organisationalUnitID, ou.organisationalUnitName, ou.exchangeCalendar, ou.foreColor, ou.backColor,
        ouu.unitUserLevelID, ouu.unitUserTypeID, ouu.priority,
        ou.organisationalUnitID AS origUnitID, ou.organisationalUnitName AS origUnitName
    FROM [User] AS u
    JOIN OrganisationalUnit_has_User AS ouu ON ouu.userID = u.userID
    JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE u.visible = 1 AND u.userID > 0
    AND (@organisationalUnitID < 0 OR ouu.organisationalUnitID = @organisationalUnitID)
    AND (ISNULL(@unitUserLevelID, 0) = 0 OR ouu.unitUserLevelID = @unitUserLevelID)
    AND ((@unitUserTypeID IS NULL AND ouu.unitUserTypeID IN ('NORMAL', 'ALIAS')) OR ouu.unitUserTypeID = @unitUserTypeID)
    AND (@appVisible IS NULL OR u.appVisible = @appVisible)
    ORDER BY u.surname, u.firstname
END
GO
CREATE PROCEDURE [dbo].[GetUserListByName]
    @lang NVARCHAR(3),
    @organisationalUnitID INT = -1,
    @unitUserLevelID INT = 0,
    @searchTerm NVARCHAR(255) = NULL,
    @unitUserTypeID VARCHAR(20) = NULL,
    @appVisible BIT = NULL
AS
BEGIN
    SELECT u.userID, u.surname, u.firstname, u.middlename, u.email, u.position, u.loginName,
        u.loginPassword, u.ntsid, u.isoCardId, u.genderValue, u.personalNumber, u.birthday,
        u.entryDate, u.retirementDate, u.visible, u.appVisible, u.memo, u.exchangeAddress,
        u.defaultDeputyID, u.defaultDeputy2ID, u.defaultDeputy3ID, u.defaultDeputy4ID, u.defaultDeputy5ID,
        u.exclusionUserID, u.userDefinedApproval, u.entryApprovalCount, u.SubstitutionRequired,
        u.SubstitutionLimit, u.SubstitutionLimitAction, u.obligatorySubstitutes, u.teilAbzug,
        u.exchangeSyncOwnInPersonal, u.exchangeSyncMembersInPersonal, u.exchangeSyncOwnInPublic,
        u.StellvertreterGruppe,
        CASE WHEN LEN(ISNULL(u.loginPassword, '')) > 0 OR LEN(ISNULL(u.ntsid, '')) > 0 OR ISNULL(u.isoCardId, 0) > 0 THEN 1 ELSE 0 END AS hasLogin,
        ou.organisationalUnitID, ou.organisationalUnitName, ou.exchangeCalendar, ou.foreColor, ou.backColor,
        ouu.unitUserLevelID, ouu.unitUserTypeID, ouu.priority,
        ou.organisationalUnitID AS origUnitID, ou.organisationalUnitName AS origUnitName
    FROM [User] AS u
    JOIN OrganisationalUnit_has_User AS ouu ON ouu.userID = u.userID
    JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE u.visible = 1 AND u.userID > 0
    AND (@organisationalUnitID < 0 OR ouu.organisationalUnitID = @organisationalUnitID)
    AND (ISNULL(@unitUserLevelID, 0) = 0 OR ouu.unitUserLevelID = @unitUserLevelID)
    AND ((@unitUserTypeID IS NULL AND ouu.unitUserTypeID IN ('NORMAL', 'ALIAS')) OR ouu.unitUserTypeID = @unitUserTypeID)
    AND (@appVisible IS NULL OR u.appVisible = @appVisible)
    AND (@searchTerm IS NULL OR LEN(@searchTerm) = 0
         OR u.surname LIKE '%' + @searchTerm + '%' OR u.firstname LIKE '%' + @searchTerm + '%'
         OR u.personalNumber LIKE '%' + @searchTerm + '%')
    ORDER BY u.surname, u.firstname
END
GO
CREATE PROCEDURE [dbo].[GetDeletedUserList]
    @lang NVARCHAR(3)
AS
BEGIN
    SELECT u.userID, u.surname, u.firstname, u.middlename, u.email, u.position, u.loginName,
        u.loginPassword, u.ntsid, u.isoCardId, u.genderValue, u.personalNumber, u.birthday,
        u.entryDate, u.retirementDate, u.visible, u.appVisible, u.memo, u.exchangeAddress,
        u.defaultDeputyID, u.defaultDeputy2ID, u.defaultDeputy3ID, u.defaultDeputy4ID, u.defaultDeputy5ID,
        u.exclusionUserID, u.userDefinedApproval, u.entryApprovalCount, u.SubstitutionRequired,
        u.SubstitutionLimit, u.SubstitutionLimitAction, u.obligatorySubstitutes, u.teilAbzug,
        u.exchangeSyncOwnInPersonal, u.exchangeSyncMembersInPersonal, u.exchangeSyncOwnInPublic,
        u.StellvertreterGruppe,
        CASE WHEN LEN(ISNULL(u.loginPassword, '')) > 0 OR LEN(ISNULL(u.ntsid, '')) > 0 OR ISNULL(u.isoCardId, 0) > 0 THEN 1 ELSE 0 END AS hasLogin,
        ou.organisationalUnitID, ou.organisationalUnitName, ou.exchangeCalendar, ou.foreColor, ou.backColor,
        ouu.unitUserLevelID, ouu.unitUserTypeID, ouu.priority,
        ou.organisationalUnitID AS origUnitID, ou.organisationalUnitName AS origUnitName
    FROM [User] AS u
    LEFT JOIN OrganisationalUnit_has_User AS ouu ON ouu.userID = u.userID AND ouu.unitUserTypeID = 'NORMAL'
    LEFT JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE u.visible = 0 AND u.userID > 0
    ORDER BY u.surname, u.firstname
END
GO
CREATE PROCEDURE [dbo].[SetUser]
    @userID BIGINT,
    @surname NVARCHAR(100),
    @firstname NVARCHAR(100),
    @middlename NVARCHAR(100) = NULL,
    @email NVARCHAR(255) = NULL,
    @position NVARCHAR(255) = NULL,
    @loginName NVARCHAR(100) = NULL,
    @loginPassword NVARCHAR(MAX) = NULL,
    @genderValue VARCHAR(10) = NULL,
    @personalNumber NVARCHAR(50) = NULL,
    @birthday DATETIME = NULL,
    @entryDate DATETIME = NULL,
    @retirementDate DATETIME = NULL,
    @defaultDeputyID BIGINT = 0,
    @defaultDeputy2ID BIGINT = 0,
    @defaultDeputy3ID BIGINT = 0,
    @defaultDeputy4ID BIGINT = 0,
    @defaultDeputy5ID BIGINT = 0,
    @organisationalUnitID INT = NULL,
    @appVisible BIT = 1,
    @userDefinedApproval BIT = 0,
    @SubstitutionRequired BIT = 0,
    @teilAbzug BIT = 0,
    @ntsid NVARCHAR(MAX) = NULL,
    @memo NVARCHAR(MAX) = NULL,
    @entryApprovalCount INT = 1,
    @obligatorySubstitutes INT = 0
AS
BEGIN
    -- @loginPassword NULL keeps the stored password; @organisationalUnitID NULL keeps the unit
    IF @userID IS NULL OR @userID <= 0
    BEGIN
        INSERT INTO [User]
        (surname, firstname, middlename, email, position, loginName, loginPassword, genderValue, personalNumber,
         birthday, entryDate, retirementDate, defaultDeputyID, defaultDeputy2ID, defaultDeputy3ID, defaultDeputy4ID,
         defaultDeputy5ID, appVisible, userDefinedApproval, SubstitutionRequired, teilAbzug, ntsid, memo,
         entryApprovalCount, obligatorySubstitutes, visible)
        VALUES
        (@surname, @firstname, @middlename, @email, @position, NULLIF(@loginName, ''), @loginPassword, @genderValue,
         @personalNumber, @birthday, ISNULL(@entryDate, '1900-01-01'), ISNULL(@retirementDate, '2200-01-01'),
         ISNULL(@defaultDeputyID, 0), ISNULL(@defaultDeputy2ID, 0), ISNULL(@defaultDeputy3ID, 0),
         ISNULL(@defaultDeputy4ID, 0), ISNULL(@defaultDeputy5ID, 0), ISNULL(@appVisible, 1),
         ISNULL(@userDefinedApproval, 0), ISNULL(@SubstitutionRequired, 0), ISNULL(@teilAbzug, 0), @ntsid, @memo,
         ISNULL(@entryApprovalCount, 1), ISNULL(@obligatorySubstitutes, 0), 1)
        SET @userID = SCOPE_IDENTITY()
    END
    ELSE
    BEGIN
        UPDATE [User] SET
            surname = @surname, firstname = @firstname, middlename = @middlename, email = @email,
            position = @position, loginName = NULLIF(@loginName, ''),
            loginPassword = ISNULL(@loginPassword, loginPassword), genderValue = @genderValue,
            personalNumber = @personalNumber, birthday = @birthday,
            entryDate = ISNULL(@entryDate, entryDate), retirementDate = ISNULL(@retirementDate, retirementDate),
            defaultDeputyID = ISNULL(@defaultDeputyID, 0), defaultDeputy2ID = ISNULL(@defaultDeputy2ID, 0),
            defaultDeputy3ID = ISNULL(@defaultDeputy3ID, 0), defaultDeputy4ID = ISNULL(@defaultDeputy4ID, 0),
            defaultDeputy5ID = ISNULL(@defaultDeputy5ID, 0), appVisible = ISNULL(@appVisible, appVisible),
            userDefinedApproval = ISNULL(@userDefinedApproval, 0), SubstitutionRequired = ISNULL(@SubstitutionRequired, 0),
            teilAbzug = ISNULL(@teilAbzug, 0), ntsid = ISNULL(@ntsid, ntsid), memo = ISNULL(@memo, memo),
            entryApprovalCount = ISNULL(@entryApprovalCount, entryApprovalCount),
            obligatorySubstitutes = ISNULL(@obligatorySubstitutes, obligatorySubstitutes)
        WHERE userID = @userID
    END
    IF @organisationalUnitID IS NOT NULL
    BEGIN
        IF EXISTS (SELECT 1 FROM OrganisationalUnit_has_User WHERE userID = @userID AND unitUserTypeID = 'NORMAL')
            UPDATE OrganisationalUnit_has_User SET organisationalUnitID = @organisationalUnitID
            WHERE userID = @userID AND unitUserTypeID = 'NORMAL'
        ELSE
            INSERT INTO OrganisationalUnit_has_User (organisationalUnitID, userID, unitUserLevelID, unitUserTypeID, priority)
            VALUES (@organisationalUnitID, @userID, 0, 'NORMAL', 0)
    END
    SELECT @userID AS userID
END
GO
CREATE PROCEDURE [dbo].[GetOrganisationalUnitListOfUser]
    @lang NVARCHAR(3),
    @userID BIGINT
AS
BEGIN
    SELECT ou.organisationalUnitID, ou.organisationalUnitName, ou.parentOrganisationalUnitID,
        ou.exchangeCalendar, ou.exchangeStoreID, ou.foreColor, ou.backColor, ou.minPresentUsers, ou.maxAbsentUsers,
        ou.minAllowedOvertimeMinutes, ou.maxAllowedOvertimeMinutes,
        ouu.unitUserLevelID, ouu.unitUserTypeID, ouu.priority
    FROM OrganisationalUnit_has_User AS ouu
    JOIN OrganisationalUnit AS ou ON ou.organisationalUnitID = ouu.organisationalUnitID
    WHERE ouu.userID = @userID AND ouu.unitUserTypeID <> 'ONLY_PRIORITY'
    ORDER BY ouu.unitUserLevelID DESC, ou.organisationalUnitName
END
GO
CREATE PROCEDURE [dbo].[getOrganisationalUnitAuthorisation]
    @lang NVARCHAR(3),
    @organisationalUnitID INT,
    @unitUserLevelID INT
AS
BEGIN
    SELECT a.authorisationID, CASE WHEN @lang = 'de' THEN ISNULL(a.authorisation_DE, a.authorisation) ELSE a.authorisation END AS authorisation
    FROM OrganisationalUnit_has_Authorisation AS oa
    JOIN Authorisation AS a ON a.authorisationID = oa.authorisationID
    WHERE oa.organisationalUnitID = @organisationalUnitID AND oa.unitUserLevelID = @unitUserLevelID
    ORDER BY a.sortOrder, a.authorisationID
END
GO
CREATE PROCEDURE [dbo].[GetUserAttributes]
    @lang NVARCHAR(3),
    @userID BIGINT,
    @locked BIT
AS
BEGIN
    SELECT a.userAttributeID, a.userAttribute, a.userAttribute AS userAttributeName,
        CASE WHEN @lang = 'de' THEN ISNULL(a.userAttribute_DE, a.userAttribute) ELSE a.userAttribute END AS translatedUserAttribute,
        a.dataType, a.locked, a.visible, v.value,
        (SELECT COUNT(*) FROM UserAttributePredefinedValue AS p WHERE p.userAttributeID = a.userAttributeID) AS predefinedCount
    FROM UserAttribute AS a
    LEFT JOIN User_has_UserAttribute AS v ON v.userAttributeID = a.userAttributeID AND v.userID = @userID
    WHERE a.locked = @locked
    ORDER BY a.sortOrder, a.userAttributeID
END
GO
CREATE PROCEDURE [dbo].[GetUserWorkDays]
    @userID BIGINT
AS
BEGIN
    SELECT userID, UserWorkDay.weekDayID, WeekDayIdentity.WeekDayLabel, workTime, abzugProzent, gueltigVon, prozentual
    FROM UserWorkDay
    JOIN WeekDayIdentity ON UserWorkDay.weekDayID = WeekDayIdentity.weekDayID
    WHERE userID = @userID AND geloescht = 0 AND aktiv = 1 AND contextTyp = 0 AND HistArbeitszeitDef = 0
    ORDER BY UserWorkDay.weekDayID ASC
END
GO
CREATE PROCEDURE [dbo].[DeleteUserWorkDays]
    @userID BIGINT
AS
BEGIN
    UPDATE UserWorkDay SET geloescht = 1, geaendertAm = GETDATE()
    WHERE userID = @userID AND geloescht = 0 AND contextTyp = 0 AND HistArbeitszeitDef = 0
END
GO
CREATE PROCEDURE [dbo].[SetUserWorkDay]
    @userID BIGINT,
    @weekDay INT,
    @workTime INT,
    @abzugProzent FLOAT = 0
AS
BEGIN
    INSERT INTO UserWorkDay (userID, weekDayID, workTime, abzugProzent, contextTyp, HistArbeitszeitDef, geloescht, aktiv, erstelltAm)
    VALUES (@userID, @weekDay, @workTime, CAST(ROUND(ISNULL(@abzugProzent, 0), 0) AS INT), 0, 0, 0, 1, SYSDATETIMEOFFSET())
END
GO
CREATE PROCEDURE [dbo].[SetManualOverTimeEntry]
    @calendarEntryID BIGINT,
    @userID BIGINT,
    @entryStart DATETIME,
    @entryEnd DATETIME,
    @caption NVARCHAR(255),
    @calendarEntryTypeID INT,
    @changerUserID BIGINT,
    @calendarEntryChangeTypeID VARCHAR(20),
    @overTimeMinutes INT,
    @comment NVARCHAR(MAX) = NULL,
    @entryTimeStamp DATETIME = NULL
AS
BEGIN
    DECLARE @stamp DATETIME
    SET @stamp = GETDATE()
    IF @calendarEntryID IS NULL OR @calendarEntryID = 0
    BEGIN
        INSERT INTO CalendarEntry (userID, entryStart, entryEnd, entryTimeStamp, caption, calendarEntryTypeID,
            visible, calendarEntryDayTimeID, overTimeMinutes, isOverTimeCustom, comment)
        VALUES (@userID, @entryStart, @entryEnd, ISNULL(@entryTimeStamp, @stamp), @caption, @calendarEntryTypeID,
            1, 'ALL_DAY', @overTimeMinutes, 1, @comment)
        SET @calendarEntryID = SCOPE_IDENTITY()
        SET @calendarEntryChangeTypeID = ISNULL(@calendarEntryChangeTypeID, 'CREATE')
    END
    ELSE
        UPDATE CalendarEntry SET entryStart = @entryStart, entryEnd = @entryEnd, caption = @caption,
            calendarEntryTypeID = @calendarEntryTypeID, overTimeMinutes = @overTimeMinutes, isOverTimeCustom = 1,
            comment = @comment
        WHERE calendarEntryID = @calendarEntryID
    INSERT INTO CalendarEntryChange (changerUserID, calendarEntryID, changeDateTime, calendarEntryChangeTypeID)
    VALUES (@changerUserID, @calendarEntryID, @stamp, ISNULL(@calendarEntryChangeTypeID, 'CHANGE'))
    SELECT @calendarEntryID AS calendarEntryID
END
GO
CREATE PROCEDURE [dbo].[SetUserMailMessage]
    @messageID BIGINT,
    @fromUserID BIGINT,
    @toUserID BIGINT,
    @calendarEntryID BIGINT = NULL,
    @msgSubject NVARCHAR(MAX),
    @msgBody NVARCHAR(MAX),
    @showActionLinks BIT = 1,
    @firstEntryId BIGINT = NULL
AS
BEGIN
    DECLARE @stamp DATETIME
    SET @stamp = GETDATE()
    IF @messageID IS NULL OR @messageID = 0
    BEGIN
        INSERT INTO [Message] (fromUserID, toUserID, calendarEntryID, msgSubject, msgBody, msgDate, showActionLinks, firstEntryId)
        VALUES (ISNULL(@fromUserID, 0), ISNULL(@toUserID, 0), NULLIF(@calendarEntryID, 0), @msgSubject, @msgBody, @stamp,
            ISNULL(@showActionLinks, 1), NULLIF(@firstEntryId, 0))
        SET @messageID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE [Message] SET msgSubject = @msgSubject, msgBody = @msgBody, showActionLinks = ISNULL(@showActionLinks, 1)
        WHERE messageID = @messageID
    SELECT @messageID AS messageID, @stamp AS stamp
END
GO
CREATE PROCEDURE [dbo].[SetVacationExpiryDate]
    @userID BIGINT,
    @vacationYear INT,
    @vacationExpiryDate DATETIME = NULL
AS
BEGIN
    IF EXISTS (SELECT 1 FROM VacationLimit WHERE userID = @userID AND vacationYear = @vacationYear)
        UPDATE VacationLimit SET vacationExpiryDate = @vacationExpiryDate
        WHERE userID = @userID AND vacationYear = @vacationYear
    ELSE
        INSERT INTO VacationLimit (userID, vacationYear, vacationExpiryDate) VALUES (@userID, @vacationYear, @vacationExpiryDate)
    SELECT 1 AS result
END
GO
CREATE PROCEDURE [dbo].[SetVacationLimit]
    @userID BIGINT,
    @vacationYear INT,
    @vacationExpiryDate DATETIME = NULL,
    @vacationLimitInDays DECIMAL(18, 2) = 0,
    @leaveOfPrevYear DECIMAL(18, 2) = 0,
    @overTimeLeaveOfPrevYear DECIMAL(18, 2) = 0,
    @leavePaid DECIMAL(18, 2) = 0,
    @extraLeave DECIMAL(18, 2) = 0,
    @imported BIT = 0,
    @extraLeaveComment NVARCHAR(MAX) = NULL,
    @notes NVARCHAR(MAX) = NULL,
    @manuallySet BIT = 0,
    @setByUserID BIGINT = 0
AS
BEGIN
    IF EXISTS (SELECT 1 FROM VacationLimit WHERE userID = @userID AND vacationYear = @vacationYear)
        UPDATE VacationLimit SET vacationExpiryDate = @vacationExpiryDate, vacationLimitInDays = @vacationLimitInDays,
            leaveOfPrevYear = @leaveOfPrevYear, overTimeLeaveOfPrevYear = @overTimeLeaveOfPrevYear, leavePaid = @leavePaid,
            extraLeave = @extraLeave, imported = @imported, extraLeaveComment = @extraLeaveComment, notes = @notes,
            manuallySet = @manuallySet, setByUserID = @setByUserID
        WHERE userID = @userID AND vacationYear = @vacationYear
    ELSE
        INSERT INTO VacationLimit (userID, vacationYear, vacationExpiryDate, vacationLimitInDays, leaveOfPrevYear,
            overTimeLeaveOfPrevYear, leavePaid, extraLeave, imported, extraLeaveComment, notes, manuallySet, setByUserID)
        VALUES (@userID, @vacationYear, @vacationExpiryDate, @vacationLimitInDays, @leaveOfPrevYear,
            @overTimeLeaveOfPrevYear, @leavePaid, @extraLeave, @imported, @extraLeaveComment, @notes, @manuallySet, @setByUserID)
END
GO
CREATE PROCEDURE [dbo].[GetPlugins]
    @pluginGUID NVARCHAR(50) = NULL,
    @version NVARCHAR(50) = NULL
AS
BEGIN
    SELECT pluginID, pluginGUID, name, version, type, installCount, autoInstall, autoUpdate, url, description
    FROM Plugin
    WHERE (@pluginGUID IS NULL OR LEN(@pluginGUID) = 0 OR pluginGUID = @pluginGUID)
    AND (@version IS NULL OR LEN(@version) = 0 OR version = @version)
    ORDER BY name
END
GO
CREATE PROCEDURE [dbo].[SetPlugin]
    @pluginID INT,
    @pluginGUID NVARCHAR(50),
    @name NVARCHAR(255),
    @version NVARCHAR(50),
    @type INT,
    @installCount INT,
    @autoInstall BIT,
    @autoUpdate BIT,
    @url NVARCHAR(MAX) = NULL,
    @description NVARCHAR(MAX) = NULL
AS
BEGIN
    IF @pluginID IS NULL OR @pluginID <= 0
    BEGIN
        SELECT @pluginID = pluginID FROM Plugin WHERE pluginGUID = @pluginGUID AND version = @version
    END
    IF @pluginID IS NULL OR @pluginID <= 0
    BEGIN
        INSERT INTO Plugin (pluginGUID, name, version, type, installCount, autoInstall, autoUpdate, url, description)
        VALUES (@pluginGUID, @name, @version, @type, @installCount, @autoInstall, @autoUpdate, @url, @description)
        SET @pluginID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE Plugin SET pluginGUID = @pluginGUID, name = @name, version = @version, type = @type,
            installCount = @installCount, autoInstall = @autoInstall, autoUpdate = @autoUpdate, url = @url,
            description = @description
        WHERE pluginID = @pluginID
    SELECT @pluginID AS pluginID
END
GO
CREATE PROCEDURE [dbo].[GetPluginUserConfig]
    @userID BIGINT,
    @pluginGUID NVARCHAR(50) = NULL
AS
BEGIN
    SELECT userID, pluginGUID, parameter, value
    FROM PluginUserConfig
    WHERE userID = @userID AND (@pluginGUID IS NULL OR LEN(@pluginGUID) = 0 OR pluginGUID = @pluginGUID)
    ORDER BY pluginGUID, parameter
END
GO
CREATE PROCEDURE [dbo].[SetPluginUserConfig]
    @userID BIGINT,
    @pluginGUID NVARCHAR(50),
    @parameter NVARCHAR(255),
    @value NVARCHAR(MAX)
AS
BEGIN
    IF EXISTS (SELECT 1 FROM PluginUserConfig WHERE userID = @userID AND pluginGUID = @pluginGUID AND parameter = @parameter)
        UPDATE PluginUserConfig SET value = @value
        WHERE userID = @userID AND pluginGUID = @pluginGUID AND parameter = @parameter
    ELSE
        INSERT INTO PluginUserConfig (userID, pluginGUID, parameter, value) VALUES (@userID, @pluginGUID, @parameter, @value)
END
GO
CREATE PROCEDURE [dbo].[SetSkill]
    @skillID INT,
    @skillName NVARCHAR(255),
    @active BIT,
    @availability INT,
    @skillCategoryID INT = NULL
AS
BEGIN
    IF @skillID IS NULL OR @skillID <= 0
    BEGIN
        INSERT INTO Skill (skillName, active, availability, skillCategoryID)
        VALUES (@skillName, @active, @availability, NULLIF(@skillCategoryID, 0))
        SET @skillID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE Skill SET skillName = @skillName, active = @active, availability = @availability,
            skillCategoryID = NULLIF(@skillCategoryID, 0)
        WHERE skillID = @skillID
    SELECT @skillID AS skillID
END
GO
CREATE PROCEDURE [dbo].[DeleteSkillCategory]
    @skillCategoryID INT
AS
BEGIN
    UPDATE Skill SET skillCategoryID = NULL WHERE skillCategoryID = @skillCategoryID
    DELETE FROM SkillCategory WHERE skillCategoryID = @skillCategoryID
END
GO
CREATE PROCEDURE [dbo].[GetCalculation]
    @calendarEntryID BIGINT
AS
BEGIN
    SELECT calculationID, calendarEntryID, userID, calendarEntryTypeID, calendarEntryChangeTypeID, dayDate,
        dayMultiplier, dayMultiplierNeu
    FROM Calculation
    WHERE calendarEntryID = @calendarEntryID
    ORDER BY dayDate
END
GO
CREATE PROCEDURE [dbo].[SetCalculation]
    @userID BIGINT,
    @calendarEntryID BIGINT,
    @calendarEntryTypeID INT,
    @calendarEntryChangeTypeID VARCHAR(20),
    @dayDate DATETIME,
    @dayMultiplier FLOAT,
    @dayMultiplierNeu FLOAT,
    @erstelltUserID BIGINT,
    @erstelltAm DATETIME,
    @geaendertUserID BIGINT,
    @geaendertAm DATETIME
AS
BEGIN
    INSERT INTO Calculation
    (calendarEntryID, userID, calendarEntryTypeID, calendarEntryChangeTypeID, dayDate, dayMultiplier, dayMultiplierNeu,
     dayMultiplierSave, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm)
    VALUES
    (@calendarEntryID, @userID, @calendarEntryTypeID, @calendarEntryChangeTypeID, @dayDate, @dayMultiplier, @dayMultiplierNeu,
     @dayMultiplier, @erstelltUserID, @erstelltAm, @geaendertUserID, @geaendertAm)
END
GO
CREATE PROCEDURE [dbo].[GetHolidays]
AS
BEGIN
    SELECT dateListID, dateListName, dateListTypeID, foreColor, backColor, parentDateListID, LaenderISOCode
    FROM DateList
    WHERE dateListTypeID = 1
    ORDER BY parentDateListID, dateListName
END
GO
CREATE PROCEDURE [dbo].[GetUserDefinedDateLists]
AS
BEGIN
    SELECT dateListID, dateListName, dateListTypeID, foreColor, backColor, parentDateListID, LaenderISOCode
    FROM DateList
    ORDER BY dateListTypeID, dateListName
END
GO
CREATE PROCEDURE [dbo].[SetDateList]
    @dateListID INT,
    @dateListName NVARCHAR(255),
    @dateListTypeID INT = 0,
    @foreColor INT = -16777216,
    @backColor INT = -5383962,
    @userIDs NVARCHAR(MAX) = NULL,
    @dates NVARCHAR(MAX) = NULL,
    @leaderUserID BIGINT = NULL,
    @dateNames NVARCHAR(MAX) = NULL,
    @dateTypeList NVARCHAR(MAX) = NULL,
    @offsetDaysList NVARCHAR(MAX) = NULL,
    @switchWeekDay1List NVARCHAR(MAX) = NULL,
    @offsetDaysSWD1List NVARCHAR(MAX) = NULL,
    @switchWeekDay2List NVARCHAR(MAX) = NULL,
    @offsetDaysSWD2List NVARCHAR(MAX) = NULL,
    @calendarWeekOffsetList NVARCHAR(MAX) = NULL,
    @complexMonthList NVARCHAR(MAX) = NULL,
    @relatedCalendarDateIDList NVARCHAR(MAX) = NULL,
    @vacationSubtractionValueList NVARCHAR(MAX) = NULL,
    @parentDateListID INT = 0,
    @LandISO NVARCHAR(10) = NULL
AS
BEGIN
    -- the lists are ';'-separated and parallel: item n of every date list belongs to the same date
    IF @dateListID IS NULL OR @dateListID <= 0
    BEGIN
        INSERT INTO DateList (dateListName, dateListTypeID, foreColor, backColor, parentDateListID, LaenderISOCode)
        VALUES (@dateListName, @dateListTypeID, @foreColor, @backColor, ISNULL(@parentDateListID, 0), @LandISO)
        SET @dateListID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE DateList SET dateListName = @dateListName, dateListTypeID = @dateListTypeID, foreColor = @foreColor,
            backColor = @backColor, parentDateListID = ISNULL(@parentDateListID, 0), LaenderISOCode = @LandISO
        WHERE dateListID = @dateListID

    DELETE FROM User_has_DateList WHERE dateListID = @dateListID
    INSERT INTO User_has_DateList (userID, dateListID, isLeader)
    SELECT CAST(s.value AS BIGINT), @dateListID,
        CASE WHEN CAST(s.value AS BIGINT) = ISNULL(@leaderUserID, 0) THEN 1 ELSE 0 END
    FROM dbo.SplitToVarcharTable(@userIDs, ';') AS s
    WHERE LEN(s.value) > 0

    DELETE FROM CalendarDate WHERE dateListID = @dateListID
    INSERT INTO CalendarDate (dateListID, calendarDate, calendarDateName, calendarDateTypeID, offsetDays,
        switchWeekDay1, offsetDaysSWD1, switchWeekDay2, offsetDaysSWD2, calendarWeekOffset, complexMonth,
        relatedCalendarDateID, vacationSubtractionValue)
    SELECT @dateListID, CAST(d.value AS DATETIME), n.value, ISNULL(NULLIF(ty.value, ''), 'FIXED_DATE'),
        CAST(ISNULL(NULLIF(o.value, ''), '0') AS INT),
        CAST(ISNULL(NULLIF(w1.value, ''), '0') AS INT), CAST(ISNULL(NULLIF(o1.value, ''), '0') AS INT),
        CAST(ISNULL(NULLIF(w2.value, ''), '0') AS INT), CAST(ISNULL(NULLIF(o2.value, ''), '0') AS INT),
        CAST(ISNULL(NULLIF(cw.value, ''), '0') AS INT), CAST(ISNULL(NULLIF(cm.value, ''), '0') AS INT),
        CAST(ISNULL(NULLIF(r.value, ''), '0') AS BIGINT), CAST(ISNULL(NULLIF(v.value, ''), '1') AS DECIMAL(18, 2))
    FROM dbo.SplitToVarcharTable(@dates, ';') AS d
    LEFT JOIN dbo.SplitToVarcharTable(@dateNames, ';') AS n ON n.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@dateTypeList, ';') AS ty ON ty.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@offsetDaysList, ';') AS o ON o.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@switchWeekDay1List, ';') AS w1 ON w1.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@offsetDaysSWD1List, ';') AS o1 ON o1.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@switchWeekDay2List, ';') AS w2 ON w2.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@offsetDaysSWD2List, ';') AS o2 ON o2.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@calendarWeekOffsetList, ';') AS cw ON cw.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@complexMonthList, ';') AS cm ON cm.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@relatedCalendarDateIDList, ';') AS r ON r.pos = d.pos
    LEFT JOIN dbo.SplitToVarcharTable(@vacationSubtractionValueList, ';') AS v ON v.pos = d.pos
    WHERE LEN(d.value) > 0

    SELECT @dateListID AS dateListID
END
GO
-- ---------------------------------------------------------------------------
-- Reference rows
-- ---------------------------------------------------------------------------
INSERT INTO [dbo].[DBVersion] ([Version], [Datum]) VALUES (2171, GETDATE())
GO
INSERT INTO [dbo].[GlobalParameter] ([parameter], [value]) VALUES (N'MGR_VERSION', N'1.0.0.0')
INSERT INTO [dbo].[GlobalParameter] ([parameter], [value]) VALUES (N'SUITE_VERSION_MIN', N'0')
INSERT INTO [dbo].[GlobalParameter] ([parameter], [value]) VALUES (N'CALENDAR_ENTRY_DAYS_UPDATED', N'1')
INSERT INTO [dbo].[GlobalParameter] ([parameter], [value]) VALUES (N'LEGACY_RECALCULATED', N'0')
GO
SET IDENTITY_INSERT [dbo].[OrganisationalUnit] ON
GO
INSERT INTO [dbo].[OrganisationalUnit] ([organisationalUnitID], [organisationalUnitName], [parentOrganisationalUnitID], [foreColor], [backColor], [erstelltAm]) VALUES (0, N'Organisation', -1, -16777216, -5383962, SYSDATETIMEOFFSET())
GO
SET IDENTITY_INSERT [dbo].[OrganisationalUnit] OFF
GO
SET IDENTITY_INSERT [dbo].[User] ON
GO
INSERT INTO [dbo].[User] ([userID], [surname], [firstname], [loginName], [loginPassword], [entryDate], [retirementDate], [visible], [appVisible]) VALUES (0, N'Admin', N'Administrator', N'ADMIN', N'H4vLEyqMWbqqCmq21tq84Nr7uP5A+DhB', '1900-01-01', '2200-01-01', 1, 0)
GO
SET IDENTITY_INSERT [dbo].[User] OFF
GO
-- the administrator's leave year of the year the database is made: the web module's lists start after the last
-- locked year among the users' years (AbsenceManager.GetLastLockedYear), so at least one year must exist
IF NOT EXISTS (SELECT 1 FROM VacationLimit WHERE userID = 0 AND vacationYear = YEAR(GETDATE()))
    INSERT INTO VacationLimit (userID, vacationYear) VALUES (0, YEAR(GETDATE()))
GO
-- the administrator (user 0) belongs to the top unit 0 as leader
IF NOT EXISTS (SELECT 1 FROM OrganisationalUnit_has_User WHERE userID = 0 AND organisationalUnitID = 0)
    INSERT INTO OrganisationalUnit_has_User (organisationalUnitID, userID, unitUserLevelID, unitUserTypeID, priority)
    VALUES (0, 0, 2, 'NORMAL', 0)
GO
INSERT INTO [dbo].[UnitUserLevel] ([unitUserLevelID], [unitUserLevel], [unitUserLevel_DE]) VALUES (0, N'Member', N'Mitarbeiter')
INSERT INTO [dbo].[UnitUserLevel] ([unitUserLevelID], [unitUserLevel], [unitUserLevel_DE]) VALUES (1, N'Assistant', N'Assistenz')
INSERT INTO [dbo].[UnitUserLevel] ([unitUserLevelID], [unitUserLevel], [unitUserLevel_DE]) VALUES (2, N'Leader', N'Leitung')
GO
-- week days numbered as the code reads and writes them (EvroLor.Utils.WorkWeekDay): 1 = Monday ... 7 = Sunday; 0 stands for every day
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (0, N'All days', N'Alle Tage')
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (1, N'Monday', N'Montag')
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (2, N'Tuesday', N'Dienstag')
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (3, N'Wednesday', N'Mittwoch')
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (4, N'Thursday', N'Donnerstag')
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (5, N'Friday', N'Freitag')
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (6, N'Saturday', N'Samstag')
INSERT INTO [dbo].[WeekDayIdentity] ([weekDayID], [WeekDayLabel], [WeekDayLabel_DE]) VALUES (7, N'Sunday', N'Sonntag')
GO
INSERT INTO [dbo].[CalendarEntryDayTime] ([calendarEntryDayTimeID], [calendarEntryDayTime], [calendarEntryDayTime_DE]) VALUES (N'ALL_DAY', N'All day', N'Ganztägig')
INSERT INTO [dbo].[CalendarEntryDayTime] ([calendarEntryDayTimeID], [calendarEntryDayTime], [calendarEntryDayTime_DE]) VALUES (N'MORNING', N'Morning', N'Vormittag')
INSERT INTO [dbo].[CalendarEntryDayTime] ([calendarEntryDayTimeID], [calendarEntryDayTime], [calendarEntryDayTime_DE]) VALUES (N'AFTERNOON', N'Afternoon', N'Nachmittag')
GO
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'CREATE')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('CREATE', N'Created', N'Erstellt', 1)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'PLAN')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('PLAN', N'Planned', N'Geplant', 2)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'APPLICATION')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('APPLICATION', N'Applied', N'Beantragt', 3)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'DEPUTYAPPROVAL')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('DEPUTYAPPROVAL', N'Approved by deputy', N'Von Stellvertretung bestätigt', 4)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'DEPUTYDISAPPROVAL')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('DEPUTYDISAPPROVAL', N'Disapproved by deputy', N'Von Stellvertretung abgelehnt', 5)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'PARTIALAPPROVAL')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('PARTIALAPPROVAL', N'Partially approved', N'Teilweise genehmigt', 6)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'APPROVAL')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('APPROVAL', N'Approved', N'Genehmigt', 7)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'DISAPPROVAL')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('DISAPPROVAL', N'Disapproved', N'Abgelehnt', 8)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'CANCELAPPLICATION')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('CANCELAPPLICATION', N'Cancellation applied', N'Stornierung beantragt', 9)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'CANCELAPPROVAL')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('CANCELAPPROVAL', N'Cancellation approved', N'Stornierung genehmigt', 10)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'CANCELATION')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('CANCELATION', N'Cancelled', N'Storniert', 11)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'DELETION')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('DELETION', N'Deleted', N'Gelöscht', 12)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'CHANGE')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('CHANGE', N'Changed', N'Geändert', NULL)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'VIEW')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('VIEW', N'Viewed', N'Angesehen', NULL)
IF NOT EXISTS (SELECT 1 FROM CalendarEntryChangeType WHERE calendarEntryChangeTypeID = 'RECALCULATION')
    INSERT INTO CalendarEntryChangeType (calendarEntryChangeTypeID, calendarEntryChangeType, calendarEntryChangeType_DE, displayPriority)
    VALUES ('RECALCULATION', N'Recalculated', N'Neu berechnet', NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'ABSENCE')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('ABSENCE', N'Absence', N'Abwesenheit')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'PRESENCE')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('PRESENCE', N'Presence', N'Anwesenheit')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'LEAVESUB_ABSENCE')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('LEAVESUB_ABSENCE', N'Leave (subtracts leave)', N'Urlaub (mit Urlaubsabzug)')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'LEAVEMOD_PRESENCE')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('LEAVEMOD_PRESENCE', N'Presence (adds leave)', N'Anwesenheit (mit Urlaubsgutschrift)')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'SICKNESS')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('SICKNESS', N'Sickness', N'Krankheit')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'OVERTIME_MADE')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('OVERTIME_MADE', N'Overtime made', N'Überstunden aufgebaut')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'OVERTIME_TAKEN')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('OVERTIME_TAKEN', N'Overtime taken', N'Überstunden abgebaut')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'VACATION_LOCK')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('VACATION_LOCK', N'Leave lock', N'Urlaubssperre')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'ZUSCHLAGE_FREE_CONV')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('ZUSCHLAGE_FREE_CONV', N'Tax-free surcharge conversion', N'Umwandlung steuerfreier Zuschläge')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'ZUSCHLAGE_TAX_CONV')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('ZUSCHLAGE_TAX_CONV', N'Taxed surcharge conversion', N'Umwandlung steuerpflichtiger Zuschläge')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'ZE_MOD_ABSENCE_DAYS')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('ZE_MOD_ABSENCE_DAYS', N'Time off in lieu (days)', N'Freizeitausgleich (Tage)')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'ZE_MOD_AUSZAHLUNG')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('ZE_MOD_AUSZAHLUNG', N'Payout', N'Auszahlung')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'ZE_GUT_SCHRIFT')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('ZE_GUT_SCHRIFT', N'Credit', N'Gutschrift')
IF NOT EXISTS (SELECT 1 FROM CalendarEntryClass WHERE calendarEntryClassID = 'ZE_REDUZIERUNG')
    INSERT INTO CalendarEntryClass (calendarEntryClassID, calendarEntryClass, calendarEntryClass_DE) VALUES ('ZE_REDUZIERUNG', N'Reduction', N'Reduzierung')
GO
INSERT INTO [dbo].[CalendarEntryDayType] ([calendarEntryDayTypeID], [calendarEntryDayType], [calendarEntryDayType_DE]) VALUES ('WORKDAY', N'Work days', N'Arbeitstage')
INSERT INTO [dbo].[CalendarEntryDayType] ([calendarEntryDayTypeID], [calendarEntryDayType], [calendarEntryDayType_DE]) VALUES ('CALENDARDAY', N'Calendar days', N'Kalendertage')
GO
INSERT INTO [dbo].[CalendarEntryCollisionType] ([calendarEntryCollisionTypeID], [calendarEntryCollision], [calendarEntryCollision_DE]) VALUES ('NONE', N'None', N'Keine')
INSERT INTO [dbo].[CalendarEntryCollisionType] ([calendarEntryCollisionTypeID], [calendarEntryCollision], [calendarEntryCollision_DE]) VALUES ('WARNING', N'Warning', N'Warnung')
INSERT INTO [dbo].[CalendarEntryCollisionType] ([calendarEntryCollisionTypeID], [calendarEntryCollision], [calendarEntryCollision_DE]) VALUES ('ERROR', N'Error', N'Fehler')
GO
-- date list types: 1 holidays, 2 projects, 3 leave locks, 4 other date lists
INSERT INTO [dbo].[DateListType] ([dateListTypeID], [dateListType], [dateListType_DE]) VALUES (1, N'Holidays', N'Feiertagsliste')
INSERT INTO [dbo].[DateListType] ([dateListTypeID], [dateListType], [dateListType_DE]) VALUES (2, N'Project', N'Projekt')
INSERT INTO [dbo].[DateListType] ([dateListTypeID], [dateListType], [dateListType_DE]) VALUES (3, N'Leave lock', N'Urlaubssperre')
INSERT INTO [dbo].[DateListType] ([dateListTypeID], [dateListType], [dateListType_DE]) VALUES (4, N'Date list', N'Datumsliste')
GO
INSERT INTO [dbo].[CalendarDateType] ([calendarDateTypeID], [calendarDateType]) VALUES (N'FIXED_DATE', N'Festes Datum')
INSERT INTO [dbo].[CalendarDateType] ([calendarDateTypeID], [calendarDateType]) VALUES (N'RELATED_TO_EASTER', N'Abhängig von Ostern')
INSERT INTO [dbo].[CalendarDateType] ([calendarDateTypeID], [calendarDateType]) VALUES (N'RELATED_TO_OTHER', N'Abhängig von anderem Datum')
INSERT INTO [dbo].[CalendarDateType] ([calendarDateTypeID], [calendarDateType]) VALUES (N'COMPLEX', N'Komplex')
INSERT INTO [dbo].[CalendarDateType] ([calendarDateTypeID], [calendarDateType]) VALUES (N'ROTATION', N'Wechselnd')
GO
-- chargeValue: days booked to the leave account per work day; a leave subtraction (LEAVESUB_ABSENCE) books -1
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Vacation', N'Urlaub', N'LEAVESUB_ABSENCE', 1, 1, -1, -16777216, -7278960, N'U', N'APPLICATION', 1, 1, 5, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Sickness', N'Krankheit', N'SICKNESS', 1, 0, 0, -16777216, -32640, N'K', N'APPROVAL', 0, 2, 5, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Special leave', N'Sonderurlaub', N'ABSENCE', 1, 0, 0, -16777216, -3308225, N'S', N'APPLICATION', 1, 3, 4, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Business trip', N'Dienstreise', N'PRESENCE', 0, 0, 0, -16777216, -5383962, N'D', N'APPLICATION', 1, 4, 3, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Training', N'Fortbildung', N'PRESENCE', 0, 0, 0, -16777216, -4144960, N'F', N'APPLICATION', 1, 5, 3, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Overtime reduction', N'Überstundenabbau', N'OVERTIME_TAKEN', 1, 0, 0, -16777216, -2968436, N'Ü', N'APPLICATION', 1, 6, 4, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Overtime', N'Überstunden', N'OVERTIME_MADE', 0, 0, 0, -16777216, -2354116, N'M', N'APPLICATION', 1, 7, 2, 0, 'WORKDAY')
-- overtime account bookings of the time tracking (desktop client's payments and time-off overview), one type per class
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Time off in lieu', N'Freizeitausgleich', N'ZE_MOD_ABSENCE_DAYS', 1, 0, 0, -16777216, -5192482, N'FA', N'APPLICATION', 1, 8, 4, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Payout', N'Auszahlung', N'ZE_MOD_AUSZAHLUNG', 0, 0, 0, -16777216, -663885, N'AZ', N'APPLICATION', 1, 9, 3, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Credit', N'Gutschrift', N'ZE_GUT_SCHRIFT', 0, 0, 0, -16777216, -7155632, N'GS', N'APPLICATION', 1, 10, 3, 0, 'WORKDAY')
INSERT INTO [dbo].[CalendarEntryType] ([calendarEntryType], [calendarEntryType_DE], [calendarEntryClassID], [isAbsence], [dayValue], [chargeValue], [foreColor], [backColor], [shortName], [defaultStatus], [approvalRequired], [sortingNumber], [prioritaet], [isCustom], [calendarEntryDayTypeID]) VALUES (N'Reduction', N'Reduzierung', N'ZE_REDUZIERUNG', 0, 0, 0, -16777216, -2987746, N'RD', N'APPLICATION', 1, 11, 3, 0, 'WORKDAY')
GO
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_USERS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_USERS', N'Administer users', N'Benutzer verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_CALENDAR_ENTRY_TYPES')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_CALENDAR_ENTRY_TYPES', N'Administer entry types', N'Eintragsarten verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_DATELISTS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_DATELISTS', N'Administer date lists', N'Datumslisten verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_PROJECTS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_PROJECTS', N'Administer projects', N'Projekte verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_GLOBALSETTINGS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_GLOBALSETTINGS', N'Administer global settings', N'Globale Einstellungen verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_LICENSES')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_LICENSES', N'View licences', N'Lizenzen anzeigen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_OVERTIME')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_OVERTIME', N'Administer overtime', N'Überstunden verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_FILTER')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_FILTER', N'Administer filters', N'Filter verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ADM_MAY_CARD_ID_ADD')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ADM_MAY_CARD_ID_ADD', N'Assign card ids', N'Kartennummern zuordnen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_DATEBARS_ADMINISTRATION')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_DATEBARS_ADMINISTRATION', N'Administer date bars', N'Datumsleisten verwalten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_TA_CAN_CREATE_APPLICATIONS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_TA_CAN_CREATE_APPLICATIONS', N'Create applications', N'Anträge stellen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES', N'Create and approve entries', N'Einträge anlegen und genehmigen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_TA_CAN_ALLOWED_ALL')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_TA_CAN_ALLOWED_ALL', N'Approve all entries', N'Alle Einträge genehmigen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF', N'Cancel own created entries', N'Selbst erstellte Einträge stornieren')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_TA_CAN_CREATE_SICKNESS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_TA_CAN_CREATE_SICKNESS', N'Create sickness entries', N'Krankmeldungen erfassen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ENTRY_CHANGE_ALL')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ENTRY_CHANGE_ALL', N'Change all entries', N'Alle Einträge ändern')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ENTRY_CHANGE_DEACTIVATED')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ENTRY_CHANGE_DEACTIVATED', N'Change entries of deactivated users', N'Einträge deaktivierter Mitarbeiter ändern')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES', N'Edit entries of other units', N'Einträge anderer Abteilungen bearbeiten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ENTRY_EDIT_OWN_OVERTIME')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ENTRY_EDIT_OWN_OVERTIME', N'Edit own overtime', N'Eigene Überstunden bearbeiten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ENTRY_EDIT_UNIT_OVERTIME')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ENTRY_EDIT_UNIT_OVERTIME', N'Edit unit overtime', N'Überstunden der Abteilung bearbeiten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ENTRY_HALF_DAYS_ALLOWED')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ENTRY_HALF_DAYS_ALLOWED', N'Half days allowed', N'Halbe Tage erlaubt')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ENTRY_USR_CAN_VIEW_SICKNESS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ENTRY_USR_CAN_VIEW_SICKNESS', N'View sickness entries', N'Krankheitseinträge sehen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY', N'Show absent/present only', N'Nur Ab-/Anwesenheit zeigen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ERW_ZEITDEF_AKTIV')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ERW_ZEITDEF_AKTIV', N'Extended work time definition', N'Erweiterte Arbeitszeitdefinition')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ORG_SHOW_ALL_ORG_ON')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ORG_SHOW_ALL_ORG_ON', N'Show all units', N'Alle Abteilungen zeigen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED', N'View up to the top unit', N'Bis zur obersten Abteilung sehen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_OWN_ORGUNIT_VISIBLE')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_OWN_ORGUNIT_VISIBLE', N'Own unit visible', N'Eigene Abteilung sichtbar')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_CAN_VIEW_SUB_GROUPS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_CAN_VIEW_SUB_GROUPS', N'View sub units', N'Unterabteilungen sehen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_REPORTS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_REPORTS', N'Reports', N'Auswertungen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_REPORTS_PLANING')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_REPORTS_PLANING', N'Planning reports', N'Planungsauswertungen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_USR_ALLOW_PRINT')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_USR_ALLOW_PRINT', N'Print', N'Drucken')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_USR_CAN_CHANGE_APPLICANT')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_USR_CAN_CHANGE_APPLICANT', N'Change applicant', N'Antragsteller ändern')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_USR_RESTRICTED_TIMELINE')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_USR_RESTRICTED_TIMELINE', N'Restricted timeline', N'Eingeschränkter Rückblick')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'UM_USR_SHOW_DEACTIVATED')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('UM_USR_SHOW_DEACTIVATED', N'Show deactivated users', N'Deaktivierte Mitarbeiter zeigen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_ADM_GLOBALSETTINGS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_ADM_GLOBALSETTINGS', N'Time tracking: global settings', N'Zeiterfassung: globale Einstellungen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_BOOKING_EDIT_OWN')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_BOOKING_EDIT_OWN', N'Time tracking: edit own bookings', N'Zeiterfassung: eigene Buchungen bearbeiten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_BOOKING_VIEW_OF_VISIBLE_USERS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_BOOKING_VIEW_OF_VISIBLE_USERS', N'Time tracking: view bookings', N'Zeiterfassung: Buchungen sehen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_BOOKING_EDIT_OF_VISIBLE_USERS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_BOOKING_EDIT_OF_VISIBLE_USERS', N'Time tracking: edit bookings', N'Zeiterfassung: Buchungen bearbeiten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS', N'Time tracking: edit payments', N'Zeiterfassung: Auszahlungen bearbeiten')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_DISABLE_SKIP_SELECTION')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_DISABLE_SKIP_SELECTION', N'Time tracking: no skipping', N'Zeiterfassung: Auswahl nicht überspringen')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_GUT_SCHRIFT')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_GUT_SCHRIFT', N'Time tracking: credit', N'Zeiterfassung: Gutschrift')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_REDUZIERUNG')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_REDUZIERUNG', N'Time tracking: reduction', N'Zeiterfassung: Reduzierung')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_MOD_AUSZAHLUNG')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_MOD_AUSZAHLUNG', N'Time tracking: payout', N'Zeiterfassung: Auszahlung')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_MOD_ABSENCE_DAYS')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_MOD_ABSENCE_DAYS', N'Time tracking: absence days', N'Zeiterfassung: Abwesenheitstage')
IF NOT EXISTS (SELECT 1 FROM Authorisation WHERE authorisationID = 'ZE_MOD_ABSENCE_TIME')
    INSERT INTO Authorisation (authorisationID, authorisation, authorisation_DE) VALUES ('ZE_MOD_ABSENCE_TIME', N'Time tracking: absence hours', N'Zeiterfassung: Abwesenheitszeiten')
GO
-- descriptions of the rights
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_USERS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer users', description_DE = N'Mitarbeiter anlegen, ändern und löschen.' WHERE authorisationID = 'UM_ADM_USERS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_USERS', N'Administer users', N'Mitarbeiter anlegen, ändern und löschen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_CALENDAR_ENTRY_TYPES')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer entry types', description_DE = N'Eintragsarten anlegen und ändern.' WHERE authorisationID = 'UM_ADM_CALENDAR_ENTRY_TYPES'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_CALENDAR_ENTRY_TYPES', N'Administer entry types', N'Eintragsarten anlegen und ändern.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_DATELISTS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer date lists', description_DE = N'Feiertagslisten, Projekte und Urlaubssperren pflegen.' WHERE authorisationID = 'UM_ADM_DATELISTS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_DATELISTS', N'Administer date lists', N'Feiertagslisten, Projekte und Urlaubssperren pflegen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_PROJECTS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer projects', description_DE = N'Projekte anlegen und Mitarbeiter zuordnen.' WHERE authorisationID = 'UM_ADM_PROJECTS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_PROJECTS', N'Administer projects', N'Projekte anlegen und Mitarbeiter zuordnen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_GLOBALSETTINGS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer global settings', description_DE = N'Programmweite Einstellungen ändern.' WHERE authorisationID = 'UM_ADM_GLOBALSETTINGS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_GLOBALSETTINGS', N'Administer global settings', N'Programmweite Einstellungen ändern.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_LICENSES')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'View licences', description_DE = N'Lizenz- und Benutzerstatistik einsehen.' WHERE authorisationID = 'UM_ADM_LICENSES'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_LICENSES', N'View licences', N'Lizenz- und Benutzerstatistik einsehen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_OVERTIME')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer overtime', description_DE = N'Überstundenkonten pflegen.' WHERE authorisationID = 'UM_ADM_OVERTIME'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_OVERTIME', N'Administer overtime', N'Überstundenkonten pflegen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_FILTER')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer filters', description_DE = N'Filter für Ansichten pflegen.' WHERE authorisationID = 'UM_ADM_FILTER'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_FILTER', N'Administer filters', N'Filter für Ansichten pflegen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ADM_MAY_CARD_ID_ADD')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Assign card ids', description_DE = N'Ausweiskarten den Mitarbeitern zuordnen.' WHERE authorisationID = 'UM_ADM_MAY_CARD_ID_ADD'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ADM_MAY_CARD_ID_ADD', N'Assign card ids', N'Ausweiskarten den Mitarbeitern zuordnen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_DATEBARS_ADMINISTRATION')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Administer date bars', description_DE = N'Datumsleisten im Kalender pflegen.' WHERE authorisationID = 'UM_DATEBARS_ADMINISTRATION'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_DATEBARS_ADMINISTRATION', N'Administer date bars', N'Datumsleisten im Kalender pflegen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_TA_CAN_CREATE_APPLICATIONS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Create applications', description_DE = N'Eigene Abwesenheiten beantragen.' WHERE authorisationID = 'UM_TA_CAN_CREATE_APPLICATIONS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_TA_CAN_CREATE_APPLICATIONS', N'Create applications', N'Eigene Abwesenheiten beantragen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Create and approve entries', description_DE = N'Einträge für andere anlegen und genehmigen.' WHERE authorisationID = 'UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES', N'Create and approve entries', N'Einträge für andere anlegen und genehmigen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_TA_CAN_ALLOWED_ALL')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Approve all entries', description_DE = N'Alle Einträge genehmigen und stornieren.' WHERE authorisationID = 'UM_TA_CAN_ALLOWED_ALL'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_TA_CAN_ALLOWED_ALL', N'Approve all entries', N'Alle Einträge genehmigen und stornieren.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Cancel own created entries', description_DE = N'Einträge stornieren, die man selbst angelegt hat.' WHERE authorisationID = 'UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF', N'Cancel own created entries', N'Einträge stornieren, die man selbst angelegt hat.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_TA_CAN_CREATE_SICKNESS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Create sickness entries', description_DE = N'Krankheitseinträge anlegen.' WHERE authorisationID = 'UM_TA_CAN_CREATE_SICKNESS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_TA_CAN_CREATE_SICKNESS', N'Create sickness entries', N'Krankheitseinträge anlegen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ENTRY_CHANGE_ALL')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Change all entries', description_DE = N'Einträge aller sichtbaren Mitarbeiter ändern.' WHERE authorisationID = 'UM_ENTRY_CHANGE_ALL'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ENTRY_CHANGE_ALL', N'Change all entries', N'Einträge aller sichtbaren Mitarbeiter ändern.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ENTRY_CHANGE_DEACTIVATED')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Change entries of deactivated users', description_DE = N'Einträge ausgeschiedener Mitarbeiter ändern.' WHERE authorisationID = 'UM_ENTRY_CHANGE_DEACTIVATED'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ENTRY_CHANGE_DEACTIVATED', N'Change entries of deactivated users', N'Einträge ausgeschiedener Mitarbeiter ändern.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Edit entries of other units', description_DE = N'Einträge außerhalb der eigenen Abteilung bearbeiten.' WHERE authorisationID = 'UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES', N'Edit entries of other units', N'Einträge außerhalb der eigenen Abteilung bearbeiten.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ENTRY_EDIT_OWN_OVERTIME')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Edit own overtime', description_DE = N'Eigene Überstundeneinträge bearbeiten.' WHERE authorisationID = 'UM_ENTRY_EDIT_OWN_OVERTIME'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ENTRY_EDIT_OWN_OVERTIME', N'Edit own overtime', N'Eigene Überstundeneinträge bearbeiten.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ENTRY_EDIT_UNIT_OVERTIME')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Edit unit overtime', description_DE = N'Überstundeneinträge der Abteilung bearbeiten.' WHERE authorisationID = 'UM_ENTRY_EDIT_UNIT_OVERTIME'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ENTRY_EDIT_UNIT_OVERTIME', N'Edit unit overtime', N'Überstundeneinträge der Abteilung bearbeiten.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ENTRY_HALF_DAYS_ALLOWED')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Half days allowed', description_DE = N'Einträge für halbe Tage anlegen.' WHERE authorisationID = 'UM_ENTRY_HALF_DAYS_ALLOWED'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ENTRY_HALF_DAYS_ALLOWED', N'Half days allowed', N'Einträge für halbe Tage anlegen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ENTRY_USR_CAN_VIEW_SICKNESS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'View sickness entries', description_DE = N'Krankheitseinträge anderer sehen.' WHERE authorisationID = 'UM_ENTRY_USR_CAN_VIEW_SICKNESS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ENTRY_USR_CAN_VIEW_SICKNESS', N'View sickness entries', N'Krankheitseinträge anderer sehen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Show absent/present only', description_DE = N'Bei anderen nur Ab- oder Anwesenheit anzeigen.' WHERE authorisationID = 'UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY', N'Show absent/present only', N'Bei anderen nur Ab- oder Anwesenheit anzeigen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ERW_ZEITDEF_AKTIV')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Extended work time definition', description_DE = N'Historische Arbeitszeiten pflegen.' WHERE authorisationID = 'UM_ERW_ZEITDEF_AKTIV'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ERW_ZEITDEF_AKTIV', N'Extended work time definition', N'Historische Arbeitszeiten pflegen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ORG_SHOW_ALL_ORG_ON')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Show all units', description_DE = N'Alle Abteilungen der Organisation sehen.' WHERE authorisationID = 'UM_ORG_SHOW_ALL_ORG_ON'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ORG_SHOW_ALL_ORG_ON', N'Show all units', N'Alle Abteilungen der Organisation sehen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'View up to the top unit', description_DE = N'Übergeordnete Abteilungen bis zur Organisation sehen.' WHERE authorisationID = 'UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED', N'View up to the top unit', N'Übergeordnete Abteilungen bis zur Organisation sehen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_OWN_ORGUNIT_VISIBLE')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Own unit visible', description_DE = N'Die Mitarbeiter der eigenen Abteilung sehen.' WHERE authorisationID = 'UM_OWN_ORGUNIT_VISIBLE'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_OWN_ORGUNIT_VISIBLE', N'Own unit visible', N'Die Mitarbeiter der eigenen Abteilung sehen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_CAN_VIEW_SUB_GROUPS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'View sub units', description_DE = N'Die Mitarbeiter der Unterabteilungen sehen.' WHERE authorisationID = 'UM_CAN_VIEW_SUB_GROUPS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_CAN_VIEW_SUB_GROUPS', N'View sub units', N'Die Mitarbeiter der Unterabteilungen sehen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_REPORTS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Reports', description_DE = N'Auswertungen erstellen.' WHERE authorisationID = 'UM_REPORTS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_REPORTS', N'Reports', N'Auswertungen erstellen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_REPORTS_PLANING')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Planning reports', description_DE = N'Planungsauswertungen erstellen.' WHERE authorisationID = 'UM_REPORTS_PLANING'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_REPORTS_PLANING', N'Planning reports', N'Planungsauswertungen erstellen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_USR_ALLOW_PRINT')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Print', description_DE = N'Ansichten drucken.' WHERE authorisationID = 'UM_USR_ALLOW_PRINT'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_USR_ALLOW_PRINT', N'Print', N'Ansichten drucken.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_USR_CAN_CHANGE_APPLICANT')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Change applicant', description_DE = N'Den Antragsteller eines Eintrags ändern.' WHERE authorisationID = 'UM_USR_CAN_CHANGE_APPLICANT'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_USR_CAN_CHANGE_APPLICANT', N'Change applicant', N'Den Antragsteller eines Eintrags ändern.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_USR_RESTRICTED_TIMELINE')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Restricted timeline', description_DE = N'Nur die letzten 30 Tage rückwirkend bearbeiten.' WHERE authorisationID = 'UM_USR_RESTRICTED_TIMELINE'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_USR_RESTRICTED_TIMELINE', N'Restricted timeline', N'Nur die letzten 30 Tage rückwirkend bearbeiten.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'UM_USR_SHOW_DEACTIVATED')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Show deactivated users', description_DE = N'Ausgeschiedene Mitarbeiter anzeigen.' WHERE authorisationID = 'UM_USR_SHOW_DEACTIVATED'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('UM_USR_SHOW_DEACTIVATED', N'Show deactivated users', N'Ausgeschiedene Mitarbeiter anzeigen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_ADM_GLOBALSETTINGS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: global settings', description_DE = N'Einstellungen der Zeiterfassung ändern.' WHERE authorisationID = 'ZE_ADM_GLOBALSETTINGS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_ADM_GLOBALSETTINGS', N'Time tracking: global settings', N'Einstellungen der Zeiterfassung ändern.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_BOOKING_EDIT_OWN')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: edit own bookings', description_DE = N'Eigene Zeitbuchungen korrigieren.' WHERE authorisationID = 'ZE_BOOKING_EDIT_OWN'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_BOOKING_EDIT_OWN', N'Time tracking: edit own bookings', N'Eigene Zeitbuchungen korrigieren.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_BOOKING_VIEW_OF_VISIBLE_USERS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: view bookings', description_DE = N'Zeitbuchungen sichtbarer Mitarbeiter sehen.' WHERE authorisationID = 'ZE_BOOKING_VIEW_OF_VISIBLE_USERS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_BOOKING_VIEW_OF_VISIBLE_USERS', N'Time tracking: view bookings', N'Zeitbuchungen sichtbarer Mitarbeiter sehen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_BOOKING_EDIT_OF_VISIBLE_USERS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: edit bookings', description_DE = N'Zeitbuchungen sichtbarer Mitarbeiter bearbeiten.' WHERE authorisationID = 'ZE_BOOKING_EDIT_OF_VISIBLE_USERS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_BOOKING_EDIT_OF_VISIBLE_USERS', N'Time tracking: edit bookings', N'Zeitbuchungen sichtbarer Mitarbeiter bearbeiten.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: edit payments', description_DE = N'Auszahlungen sichtbarer Mitarbeiter bearbeiten.' WHERE authorisationID = 'ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS', N'Time tracking: edit payments', N'Auszahlungen sichtbarer Mitarbeiter bearbeiten.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_DISABLE_SKIP_SELECTION')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: no skipping', description_DE = N'Die Auswahl von Kunde und Projekt immer zeigen.' WHERE authorisationID = 'ZE_DISABLE_SKIP_SELECTION'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_DISABLE_SKIP_SELECTION', N'Time tracking: no skipping', N'Die Auswahl von Kunde und Projekt immer zeigen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_GUT_SCHRIFT')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: credit', description_DE = N'Zeitgutschriften buchen.' WHERE authorisationID = 'ZE_GUT_SCHRIFT'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_GUT_SCHRIFT', N'Time tracking: credit', N'Zeitgutschriften buchen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_REDUZIERUNG')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: reduction', description_DE = N'Zeitreduzierungen buchen.' WHERE authorisationID = 'ZE_REDUZIERUNG'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_REDUZIERUNG', N'Time tracking: reduction', N'Zeitreduzierungen buchen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_MOD_AUSZAHLUNG')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: payout', description_DE = N'Überstunden auszahlen.' WHERE authorisationID = 'ZE_MOD_AUSZAHLUNG'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_MOD_AUSZAHLUNG', N'Time tracking: payout', N'Überstunden auszahlen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_MOD_ABSENCE_DAYS')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: absence days', description_DE = N'Abwesenheiten in Tagen erfassen.' WHERE authorisationID = 'ZE_MOD_ABSENCE_DAYS'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_MOD_ABSENCE_DAYS', N'Time tracking: absence days', N'Abwesenheiten in Tagen erfassen.')
IF EXISTS (SELECT 1 FROM SYS_AUTH_DESCRIPTION WHERE authorisationID = 'ZE_MOD_ABSENCE_TIME')
    UPDATE SYS_AUTH_DESCRIPTION SET description = N'Time tracking: absence hours', description_DE = N'Abwesenheiten in Stunden erfassen.' WHERE authorisationID = 'ZE_MOD_ABSENCE_TIME'
ELSE
    INSERT INTO SYS_AUTH_DESCRIPTION (authorisationID, description, description_DE) VALUES ('ZE_MOD_ABSENCE_TIME', N'Time tracking: absence hours', N'Abwesenheiten in Stunden erfassen.')
GO
-- rights of the top unit by level (0 member, 1 assistant, 2 leader)
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 0, N'UM_TA_CAN_CREATE_APPLICATIONS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 0, N'UM_OWN_ORGUNIT_VISIBLE')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 0, N'UM_ENTRY_HALF_DAYS_ALLOWED')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 0, N'UM_USR_ALLOW_PRINT')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 0, N'ZE_BOOKING_EDIT_OWN')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'UM_TA_CAN_CREATE_APPLICATIONS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'UM_OWN_ORGUNIT_VISIBLE')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'UM_ENTRY_HALF_DAYS_ALLOWED')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'UM_USR_ALLOW_PRINT')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'ZE_BOOKING_EDIT_OWN')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'UM_CAN_VIEW_SUB_GROUPS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'UM_REPORTS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 1, N'ZE_BOOKING_VIEW_OF_VISIBLE_USERS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_TA_CAN_CREATE_APPLICATIONS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_OWN_ORGUNIT_VISIBLE')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_ENTRY_HALF_DAYS_ALLOWED')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_USR_ALLOW_PRINT')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'ZE_BOOKING_EDIT_OWN')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_CAN_VIEW_SUB_GROUPS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_REPORTS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'ZE_BOOKING_VIEW_OF_VISIBLE_USERS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_TA_CAN_ALLOWED_ALL')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_ENTRY_CHANGE_ALL')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_ENTRY_USR_CAN_VIEW_SICKNESS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_REPORTS_PLANING')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'UM_TA_CAN_CREATE_SICKNESS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'ZE_BOOKING_EDIT_OF_VISIBLE_USERS')
INSERT INTO [dbo].[OrganisationalUnit_has_Authorisation] ([organisationalUnitID], [unitUserLevelID], [authorisationID]) VALUES (0, 2, N'ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS')
GO
-- the administrator (user 0) holds every right
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_USERS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_CALENDAR_ENTRY_TYPES', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_DATELISTS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_PROJECTS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_GLOBALSETTINGS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_LICENSES', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_OVERTIME', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_FILTER', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ADM_MAY_CARD_ID_ADD', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_DATEBARS_ADMINISTRATION', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_TA_CAN_CREATE_APPLICATIONS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_TA_CAN_ALLOWED_ALL', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_TA_CAN_CREATE_SICKNESS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ENTRY_CHANGE_ALL', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ENTRY_CHANGE_DEACTIVATED', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ENTRY_EDIT_OWN_OVERTIME', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ENTRY_EDIT_UNIT_OVERTIME', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ENTRY_HALF_DAYS_ALLOWED', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ENTRY_USR_CAN_VIEW_SICKNESS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ERW_ZEITDEF_AKTIV', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ORG_SHOW_ALL_ORG_ON', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_OWN_ORGUNIT_VISIBLE', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_CAN_VIEW_SUB_GROUPS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_REPORTS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_REPORTS_PLANING', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_USR_ALLOW_PRINT', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_USR_CAN_CHANGE_APPLICANT', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_USR_RESTRICTED_TIMELINE', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'UM_USR_SHOW_DEACTIVATED', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_ADM_GLOBALSETTINGS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_BOOKING_EDIT_OWN', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_BOOKING_VIEW_OF_VISIBLE_USERS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_BOOKING_EDIT_OF_VISIBLE_USERS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_ZAHLUNG_EDIT_OF_VISIBLE_USERS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_DISABLE_SKIP_SELECTION', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_GUT_SCHRIFT', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_REDUZIERUNG', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_MOD_AUSZAHLUNG', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_MOD_ABSENCE_DAYS', 1)
INSERT INTO [dbo].[User_has_Authorisation] ([userID], [authorisationID], [allowed]) VALUES (0, N'ZE_MOD_ABSENCE_TIME', 1)
GO
-- system attributes (locked); 9 is the memo
SET IDENTITY_INSERT [dbo].[UserAttribute] ON
GO
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (1, N'Phone', N'Telefon', 'TEXT', 1, 1, 1)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (2, N'Mobile', N'Mobiltelefon', 'TEXT', 1, 1, 2)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (3, N'Fax', N'Fax', 'TEXT', 1, 1, 3)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (4, N'Room', N'Raum', 'TEXT', 1, 1, 4)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (5, N'Street', N'Straße', 'TEXT', 1, 1, 5)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (6, N'Postcode', N'Postleitzahl', 'TEXT', 1, 1, 6)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (7, N'City', N'Ort', 'TEXT', 1, 1, 7)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (8, N'Cost centre', N'Kostenstelle', 'TEXT', 1, 1, 8)
INSERT INTO [dbo].[UserAttribute] ([userAttributeID], [userAttribute], [userAttribute_DE], [dataType], [locked], [visible], [sortOrder]) VALUES (9, N'Memo', N'Notiz', 'TEXT', 1, 1, 9)
GO
SET IDENTITY_INSERT [dbo].[UserAttribute] OFF
GO
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_APPLIED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_APPLIED', N'Applies to employee: {applicant}
{entryType} from {startDate} to {endDate} has been applied for.', N'Betrifft: {applicant}
{entryType} von {startDate} bis {endDate} wurde beantragt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_APPLIED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_APPLIED', N'{entryType} for {applicant} has been applied for.', N'{entryType} für {applicant} wurde beantragt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_APPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_APPROVED', N'Applies to employee: {applicant}
{entryType} from {startDate} to {endDate} has been approved by {approver}.', N'Betrifft: {applicant}
{entryType} von {startDate} bis {endDate} wurde von {approver} genehmigt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_APPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_APPROVED', N'{entryType} for {applicant} has been approved.', N'{entryType} für {applicant} wurde genehmigt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DISAPPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DISAPPROVED', N'Applies to employee: {applicant}
{entryType} from {startDate} to {endDate} has been disapproved.', N'Betrifft: {applicant}
{entryType} von {startDate} bis {endDate} wurde abgelehnt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DISAPPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DISAPPROVED', N'{entryType} for {applicant} has been disapproved.', N'{entryType} für {applicant} wurde abgelehnt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_CANCELAPPLICATION')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_CANCELAPPLICATION', N'Applies to employee: {applicant}
{entryType} from {startDate} to {endDate} has been applied for cancelation.', N'Betrifft: {applicant}
{entryType} von {startDate} bis {endDate} wurde zur Stornierung beantragt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_CANCELAPPLICATION')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_CANCELAPPLICATION', N'{entryType} for {applicant} has been applied for cancelation.', N'{entryType} für {applicant} wurde zur Stornierung beantragt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_CANCELED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_CANCELED', N'Applies to employee: {applicant}
{entryType} from {startDate} to {endDate} has been canceled.', N'Betrifft: {applicant}
{entryType} von {startDate} bis {endDate} wurde storniert.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_CANCELED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_CANCELED', N'{entryType} for {applicant} has been canceled.', N'{entryType} für {applicant} wurde storniert.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DEPUTYREQUEST')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DEPUTYREQUEST', N'Applies to employee: {applicant}
You are asked to be the deputy during {entryType} from {startDate} to {endDate}.', N'Betrifft: {applicant}
Sie werden gebeten, während {entryType} von {startDate} bis {endDate} die Stellvertretung zu übernehmen.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DEPUTYREQUEST')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DEPUTYREQUEST', N'Deputy request for {entryType} of {applicant}', N'Anfrage zur Stellvertretung bei {entryType} von {applicant}')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DEPUTYAPPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DEPUTYAPPROVED', N'Applies to employee: {applicant}
Deputation for {entryType} from {startDate} to {endDate} has been approved.', N'Betrifft: {applicant}
Stellvertretung für {entryType} von {startDate} bis {endDate} wurde genehmigt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DEPUTYAPPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DEPUTYAPPROVED', N'Deputation for {entryType} for {applicant} has been approved.', N'Stellvertretung bei {entryType} für {applicant} wurde genehmigt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DEPUTYDISAPPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DEPUTYDISAPPROVED', N'Applies to employee: {applicant}
Deputation for {entryType} from {startDate} to {endDate} has been disapproved.', N'Betrifft: {applicant}
Stellvertretung für {entryType} von {startDate} bis {endDate} wurde abgelehnt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DEPUTYDISAPPROVED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DEPUTYDISAPPROVED', N'Deputation for {entryType} for {applicant} has been disapproved.', N'Stellvertretung bei {entryType} für {applicant} wurde abgelehnt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DEPUTYINFO')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DEPUTYINFO', N'Applies to employee: {applicant}
You are the deputy during {entryType} from {startDate} to {endDate}.', N'Betrifft: {applicant}
Sie sind Stellvertretung während {entryType} von {startDate} bis {endDate}.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DEPUTYINFO')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DEPUTYINFO', N'Deputation for {entryType} of {applicant}', N'Stellvertretung bei {entryType} von {applicant}')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DEPUTYCANCELINFO')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DEPUTYCANCELINFO', N'Applies to employee: {applicant}
{entryType} from {startDate} to {endDate} has been canceled; your deputation ends.', N'Betrifft: {applicant}
{entryType} von {startDate} bis {endDate} wurde storniert; Ihre Stellvertretung entfällt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DEPUTYCANCELINFO')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DEPUTYCANCELINFO', N'Deputation for {entryType} of {applicant} canceled', N'Stellvertretung bei {entryType} von {applicant} entfällt')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DEPUTYCANCELATONREQUEST')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DEPUTYCANCELATONREQUEST', N'Applies to employee: {applicant}
Cancelation of {entryType} from {startDate} to {endDate} has been applied for; you are the deputy.', N'Betrifft: {applicant}
Für {entryType} von {startDate} bis {endDate}, bei dem Sie Stellvertretung sind, wurde die Stornierung beantragt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DEPUTYCANCELATONREQUEST')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DEPUTYCANCELATONREQUEST', N'Cancelation applied for {entryType} of {applicant}', N'Stornierung beantragt: {entryType} von {applicant}')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG_DISAPPROVED__STORNIEREBEATRAGT')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG_DISAPPROVED__STORNIEREBEATRAGT', N'Applies to employee: {applicant}
The cancelation of {entryType} from {startDate} to {endDate} has been disapproved.', N'Betrifft: {applicant}
Die Stornierung von {entryType} von {startDate} bis {endDate} wurde abgelehnt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_DISAPPROVED_STORNIEREBEATRAGT')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_DISAPPROVED_STORNIEREBEATRAGT', N'Cancelation of {entryType} for {applicant} has been disapproved.', N'Stornierung von {entryType} für {applicant} wurde abgelehnt.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'MSG__APPLIED_AND_CANCELED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('MSG__APPLIED_AND_CANCELED', N'Applies to employee: {applicant}
{entryType} from {startDate} to {endDate} has been applied for and canceled.', N'Betrifft: {applicant}
{entryType} von {startDate} bis {endDate} wurde beantragt und storniert.')
IF NOT EXISTS (SELECT 1 FROM TextTemplate WHERE textTemplateID = 'SUBJ_APPLIED_AND_CANCELED')
    INSERT INTO TextTemplate (textTemplateID, textTemplate, textTemplate_DE) VALUES ('SUBJ_APPLIED_AND_CANCELED', N'{entryType} for {applicant} has been applied for and canceled.', N'{entryType} für {applicant} wurde beantragt und storniert.')
GO
-- time tracking: reference rows
SET IDENTITY_INSERT [dbo].[TimeTableType] ON
GO
INSERT INTO [dbo].[TimeTableType] ([timeTableTypeID], [timeTableType], [timeTableType_DE], [isEnabled], [isAbsence], [isOutOfOffice], [isVisible], [isCustom], [foreColor], [backColor])
VALUES (0, N'Arbeitszeit', N'Arbeitszeit', 1, 0, 0, 1, 0, -16777216, -5383962)
INSERT INTO [dbo].[TimeTableType] ([timeTableTypeID], [timeTableType], [timeTableType_DE], [isEnabled], [isAbsence], [isOutOfOffice], [isVisible], [isCustom], [foreColor], [backColor])
VALUES (1, N'Pause', N'Pause', 1, 0, 0, 1, 0, -16777216, -256)
INSERT INTO [dbo].[TimeTableType] ([timeTableTypeID], [timeTableType], [timeTableType_DE], [isEnabled], [isAbsence], [isOutOfOffice], [isVisible], [isCustom], [foreColor], [backColor])
VALUES (2, N'Automatische Pause', N'Automatische Pause', 1, 0, 0, 0, 0, -16777216, -256)
INSERT INTO [dbo].[TimeTableType] ([timeTableTypeID], [timeTableType], [timeTableType_DE], [isEnabled], [isAbsence], [isOutOfOffice], [isVisible], [isCustom], [foreColor], [backColor])
VALUES (3, N'Gleittag', N'Gleittag', 1, 1, 0, 1, 0, -16777216, -5383962)
GO
SET IDENTITY_INSERT [dbo].[TimeTableType] OFF
GO
SET IDENTITY_INSERT [dbo].[TimeTableProject] ON
GO
INSERT INTO [dbo].[TimeTableProject] ([timeTableProjectID], [timeTableProject], [isEnabled], [isAbsence], [isOutOfOffice], [isVisible], [isCustom], [foreColor], [backColor])
VALUES (0, N'Kein Projekt', 1, 0, 0, 1, 0, -16777216, -5383962)
GO
SET IDENTITY_INSERT [dbo].[TimeTableProject] OFF
GO
-- global time-tracking settings (kontextTypID 1 = global context, kontextID 0); time tracking is on since the day the
-- database is made (UTC midnight, in the "u" form the settings are read in)
INSERT INTO [dbo].[TimeSetting] ([kontextTypID], [kontextID], [setting], [value], [gueltigVon], [erstelltUserID], [erstelltAm])
VALUES (1, 0, N'ZeiterfassungAktiv', N'True', '1900-01-01T00:00:00', 0, SYSDATETIMEOFFSET())
INSERT INTO [dbo].[TimeSetting] ([kontextTypID], [kontextID], [setting], [value], [gueltigVon], [erstelltUserID], [erstelltAm])
VALUES (1, 0, N'ZeiterfassungAktivSeit', CONVERT(nvarchar(10), SYSUTCDATETIME(), 120) + N' 00:00:00Z', '1900-01-01T00:00:00', 0, SYSDATETIMEOFFSET())
INSERT INTO [dbo].[TimeSetting] ([kontextTypID], [kontextID], [setting], [value], [gueltigVon], [erstelltUserID], [erstelltAm])
VALUES (1, 0, N'MinusstundenVerrechnen', N'True', '1900-01-01T00:00:00', 0, SYSDATETIMEOFFSET())
INSERT INTO [dbo].[TimeSetting] ([kontextTypID], [kontextID], [setting], [value], [gueltigVon], [erstelltUserID], [erstelltAm])
VALUES (1, 0, N'AktTagImSaldoBeruecksichtigen', N'False', '1900-01-01T00:00:00', 0, SYSDATETIMEOFFSET())
INSERT INTO [dbo].[TimeSetting] ([kontextTypID], [kontextID], [setting], [value], [gueltigVon], [erstelltUserID], [erstelltAm])
VALUES (1, 0, N'ZuschlagAktiv', N'False', '1900-01-01T00:00:00', 0, SYSDATETIMEOFFSET())
GO
IF NOT EXISTS (SELECT 1 FROM [dbo].[TimeKunde] WHERE [id] = 0)
BEGIN
    SET IDENTITY_INSERT [dbo].[TimeKunde] ON
    INSERT INTO [dbo].[TimeKunde] ([id], [bezeichnung], [aktiv], [erstelltUserID], [erstelltAm]) VALUES (0, N'Keiner', 1, 0, SYSDATETIMEOFFSET())
    SET IDENTITY_INSERT [dbo].[TimeKunde] OFF
END
GO
