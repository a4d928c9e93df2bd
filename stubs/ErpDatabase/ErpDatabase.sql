-- ============================================================================
-- Stand-in for the ERP system's database (the merchandise management, "WAWI"),
-- which the sync service's ERP job (015 WawiSynchronisation, through 012
-- SyncWawi/WawiSyncDB.cs) reaches with its own connection string
-- (SyncSettings.xml, WawiConnectionString).
--
-- It holds only the tables and columns that code reads and writes:
--   Wawi_Adressen        customers; rows with pp_relevant = 1 become TimeKunde rows
--   Wawi_Artikel         articles;  rows with pp_relevant = 1 become TimeTableType rows
--   WaWi_TimeAbrechnung  billing rows the job exports; the ERP side bills them
--                        (abgerechnet = 1), the job brings that back and sets
--                        abgerechnetSync = 1
-- and a few sample rows.
--
-- Create it as a second database on the SQL Server stand-in:
--   --create WAWI stubs/ErpDatabase/ErpDatabase.sql
-- ============================================================================
CREATE TABLE [dbo].[Wawi_Adressen] (
    [ID] [int] NOT NULL PRIMARY KEY,
    [Name1] [nvarchar](255) NOT NULL,
    [pp_relevant] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[Wawi_Artikel] (
    [ID] [int] NOT NULL PRIMARY KEY,
    [Artikelnummer] [nvarchar](50) NOT NULL,
    [Bezeichnungkurz] [nvarchar](255) NOT NULL,
    [pp_relevant] [bit] NOT NULL DEFAULT (0)
)
GO
CREATE TABLE [dbo].[WaWi_TimeAbrechnung] (
    [id] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [timeAbrechnungId] [bigint] NOT NULL,
    [dauer] [bigint] NOT NULL,
    [timestampIdVon] [bigint] NOT NULL,
    [timestampVon] [datetimeoffset](7) NOT NULL,
    [timestampIdBis] [bigint] NOT NULL,
    [timestampBis] [datetimeoffset](7) NOT NULL,
    [typeId] [int] NOT NULL,
    [projektId] [int] NOT NULL,
    [projekt] [nvarchar](255) NULL,
    [kundeId] [bigint] NOT NULL,
    [kommentar] [nvarchar](max) NOT NULL DEFAULT (''),
    [wawiIdArtikel] [bigint] NOT NULL,
    [wawiIdKunde] [bigint] NOT NULL,
    [mitarbeiterId] [bigint] NOT NULL,
    [mitarbeiter] [nvarchar](255) NOT NULL,
    [abgerechnet] [bit] NOT NULL DEFAULT (0),
    [abgerechnetSync] [bit] NOT NULL DEFAULT (0),
    [deleted] [bit] NOT NULL DEFAULT (0),
    [abgerechnetTyp] [int] NULL,
    [abgerechnetDatum] [datetime] NULL,
    [abgerechnetKonto] [int] NULL,
    [abgerechnetPositionId] [int] NULL,
    [abgerechnetBelegId] [int] NULL,
    [erstelltUserID] [bigint] NULL,
    [erstelltAm] [datetimeoffset](7) NULL,
    [geaendertUserID] [bigint] NULL,
    [geaendertAm] [datetimeoffset](7) NULL
)
GO
-- Sample rows: two customers and two articles for the time tracking, one of each not.
INSERT INTO [dbo].[Wawi_Adressen] ([ID], [Name1], [pp_relevant]) VALUES (10001, N'Muster Maschinenbau GmbH', 1)
INSERT INTO [dbo].[Wawi_Adressen] ([ID], [Name1], [pp_relevant]) VALUES (10002, N'Beispiel Handel KG', 1)
INSERT INTO [dbo].[Wawi_Adressen] ([ID], [Name1], [pp_relevant]) VALUES (10003, N'Lieferant ohne Zeiterfassung AG', 0)
INSERT INTO [dbo].[Wawi_Artikel] ([ID], [Artikelnummer], [Bezeichnungkurz], [pp_relevant]) VALUES (20001, N'DL-100', N'Montage', 1)
INSERT INTO [dbo].[Wawi_Artikel] ([ID], [Artikelnummer], [Bezeichnungkurz], [pp_relevant]) VALUES (20002, N'DL-200', N'Wartung', 1)
INSERT INTO [dbo].[Wawi_Artikel] ([ID], [Artikelnummer], [Bezeichnungkurz], [pp_relevant]) VALUES (20003, N'HW-900', N'Ersatzteil', 0)
GO
