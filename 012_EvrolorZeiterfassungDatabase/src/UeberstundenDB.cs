/*
 * Static data access for an employee's overtime account on SQL Server, built on BaseDB for the
 * command timeout and the insert and update tracking parameters. Monthly balances live in
 * TimeUeberstunden as tick counts over half-open periods (zeitraumVon <= point < zeitraumBis). A
 * shadow table caches computed balances together with a needRecalculation flag that
 * SetNeedRecalculation sets and the shadow update clears. A month close writes one
 * TimeUeberstundenMeta row first, and its identity then links the per-day rows and surcharge rows
 * through metaId. Most methods open their own connection from SingletoneDBConnection, run one
 * statement and close it, so multi-step operations such as SetKontostandUeberstunden or
 * MonatFreigeben share no transaction. Failures are mostly logged and rethrown as SystemException
 * with a message key, while a few readers log and return an empty, null or default value instead.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Data.Overtime;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.SqlClient;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;

namespace Evrolor.Zeiterfassung.Database
{
    /// <summary>
    /// 010 Datenzugriffe zum Überstundenkonto eines Mitarbeiters
    /// </summary>
    public class UeberstundenDB : BaseDB
    {
        /// <summary>
        /// 010 SQL SELECT
        /// der Überstundenkontostände eines Mitarbeiters
        /// zu einem bestimmte Zeitpunkt
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_SELECT_UEBERSTUNDENKONTO_DES_MITARBEITERS =
@"SELECT TOP 1 id, 
                userID, 
                zeitraumVon, 
                zeitraumBis, 
                kontostand, 
                abgeschlossenUserID, 
                abgeschlossenAm, 
                verifiziertUserID, 
                aktiv, 
                kommentar, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm 
FROM TimeUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT AND @ZEITPUNKT < zeitraumBis AND aktiv = 1
ORDER BY abgeschlossenAm DESC";

        /// <summary>
        /// 010 SQL SELECT
        /// der Überstundenkontostände eines Mitarbeiters
        /// zu einem bestimmte Zeitpunkt
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_SELECT_UEBERSTUNDEN_SONDERKONTO_DES_MITARBEITERS =
@"SELECT id, 
                userID, 
                zeitraumVon, 
                zeitraumBis, 
                kontostand, 
                abgeschlossenUserID, 
                abgeschlossenAm, 
                verifiziertUserID, 
                aktiv, 
                kommentar, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm 
FROM TimeUeberstundenSonderkonto 
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT AND @ZEITPUNKT < zeitraumBis AND aktiv = 1";

        /// <summary>
        /// 010a für die Stand Ermittung über SQL
        /// </summary>
        public const string SQL_SELECT_STAND_DES_MITARBEITERS =
@"SELECT id, 
                kontostand 
FROM TimeUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT 
AND @ZEITPUNKT < zeitraumBis 
AND aktiv = 1
ORDER BY abgeschlossenAm DESC";

        /// <summary>
        /// 010a für die Stand Ermittung über SQL
        /// </summary>
        public const string SQL_SELECT_STAND_SONDERKONTO_DES_MITARBEITERS =
@"SELECT id, 
                userID, 
                zeitraumVon, 
                zeitraumBis,
                kontostand, 
                abgeschlossenUserID, 
                abgeschlossenAm, 
                verifiziertUserID, 
                aktiv, 
                kommentar, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm 
FROM TimeUeberstundenSonderkonto 
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT 
AND @ZEITPUNKT < zeitraumBis 
AND aktiv = 1
ORDER BY abgeschlossenAm DESC";

        /// <summary>
        /// 020 SQL SELECT
        /// auf die Tabelle TimeShadowUeberstunden
        /// dieser speichert die Kotenstände der Arbeitszeit Überstundenkonten
        /// nach der Berechnung
        /// </summary>
        public const string SQL_SELECT_STAND_FOR_OFFENE_MOMAT =
                            @"SELECT kontostand 
FROM TimeShadowUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT 
AND @ZEITPUNKT < zeitraumBis 
AND aktiv = 1
ORDER BY geaendertAm DESC";

        public const string SQL_SELECT_NEED_RECALCULATION =
                    @"SELECT needRecalculation 
FROM TimeShadowUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT 
AND @ZEITPUNKT < zeitraumBis 
AND aktiv = 1
ORDER BY geaendertAm DESC";

        /// <summary>
        /// 030 SQL INSERT
        /// neuer Eintrag im Überstundenkonto eines Mitarbeiters
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_INSERT_UEBERSTUNDENKONTOSTAND_DES_MITARBEITERS =
@"INSERT INTO TimeUeberstunden (
                userID, 
                zeitraumVon, 
                zeitraumBis, 
                kontostand, 
                aktiv, 
                kommentar,
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm) 
VALUES (
                @USER_ID, 
                @VON, 
                @BIS, 
                @KONTOSTAND, 
                1, 
                @KOMMENTAR,
                @ERSTELLT_USER_ID, 
                @ERSTELLT_DATUM, 
                @GEAENDERT_USER_ID, 
                @GEAENDERT_DATUM);
SELECT SCOPE_IDENTITY()";

        /// <summary>
        /// 030 SQL INSERT
        /// neuer Eintrag im Überstundenkonto eines Mitarbeiters
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_INSERT_UEBERSTUNDEN_SONDERKONTOSTAND_DES_MITARBEITERS =
@"INSERT INTO TimeUeberstundenSonderkonto (
                userID, 
                zeitraumVon, 
                zeitraumBis, 
                kontostand, 
                abgeschlossenUserID, 
                abgeschlossenAm, 
                verifiziertUserID, 
                verifiziertAm, 
                aktiv, 
                kommentar,
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm,
                berVerfahrenAutoPause) 
VALUES (
                @USER_ID, 
                @VON, 
                @BIS, 
                @KONTOSTAND, 
                @ABGESCHLOSSEN_USER_ID, 
                @ABGESCHLOSSEN_AM, 
                @VERIFIZIERT_USER_ID, 
                @VERIFIZIERT_AM, 
                @AKTIV, 
                @KOMMENTAR,
                @ERSTELLT_USER_ID, 
                @ERSTELLT_DATUM, 
                @GEAENDERT_USER_ID, 
                @GEAENDERT_DATUM,
                @BER_VERF_AUTOPAUSE);
SELECT SCOPE_IDENTITY()";

        /// <summary>
        /// 040 SQL INSERT
        /// neuer Eintrag im Schattenkonto zum  Kontostand
        /// nach dem letzten Neu Berechnung.
        /// Werte werden jeden tag ermittelt, und wenn Anfrage sich unterscheitet
        /// wird ein neuer Eintrag erstellt
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_INSERT_SCHATTEN_KONTOSTAND_DES_MITARBEITERS =
@"INSERT INTO TimeShadowUeberstunden (
                userID, 
                zeitraumVon, 
                zeitraumBis, 
                kontostand, 
                needRecalculation, 
                aktiv, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm) 
VALUES (
                @USER_ID, 
                @VON, 
                @BIS, 
                @KONTOSTAND, 
                0, 
                @AKTIV, 
                @ERSTELLT_USER_ID, 
                @ERSTELLT_DATUM, 
                @GEAENDERT_USER_ID, 
                @GEAENDERT_DATUM)";


        /// <summary>
        /// 050 SQL SELECT
        /// der Kontostände eines Mitarbeiters
        /// in das Schattenkonto
        /// zu einem bestimmte Zeitpunkt
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_SELECT_SCHATTEN_KONTO_DES_MITARBEITERS =
@"SELECT id, 
                userID, 
                zeitraumVon, 
                zeitraumBis, 
                kontostand, 
                aktiv, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm 
FROM TimeShadowUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT AND @ZEITPUNKT < zeitraumBis AND aktiv = 1";

        /// <summary>
        /// 050 SQL UPDATE
        /// aktuallisieren des Schattenkonto
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_UPDATE_SCHATTEN_KONTOSTAND_DES_MITARBEITERS =
@"UPDATE TimeShadowUeberstunden
SET kontostand = @KONTOSTAND, 
    needRecalculation = 0,
    geaendertUserID = @GEAENDERT_USER_ID, 
    geaendertAm = @GEAENDERT_DATUM
WHERE id = @ID
AND aktiv = 1";

        /// <summary>
        /// Overwrites balance (in ticks) and comment of one standard-account row by primary key.
        /// Unlike the shadow update, it has no aktiv filter, so it also changes a released row if
        /// given that row's id.
        /// </summary>
        public const string SQL_UPDATE_UEBERSTUNDENKONTOSTAND_DES_MITARBEITERS =
@"UPDATE TimeUeberstunden
SET kontostand = @KONTOSTAND,
    kommentar = @KOMMENTAR, 
    geaendertUserID = @GEAENDERT_USER_ID, 
    geaendertAm = @GEAENDERT_DATUM 
WHERE id = @ID";

        /// <summary>
        /// 070 SQL UPDATE
        /// bei jede Änderung die ein neu Berechnung des Ueberstundenstand notwendig macht
        /// werden Einträge gekennzeichnet die neu Berechnet werden sollte
        /// mit einem aktiven Lesezugriff wird der Wert neu ermittelt
        /// angefordert im Jahre 2019 über Datenbank View
        /// </summary>
        public const string SQL_UPDATE_NEED_CALCULATION =
@"UPDATE TimeShadowUeberstunden
SET needRecalculation = 1, 
    geaendertUserID = @GEAENDERT_USER_ID, 
    geaendertAm = @GEAENDERT_DATUM 
WHERE userID = @USER_ID 
AND aktiv = 1
AND zeitraumVon >= @ZEITPUNKT";

        /// <summary>
        /// Closes a special-account row in one statement: balance, comment, closing user and time,
        /// tracking fields and berVerfahrenAutoPause. Rows already deactivated with aktiv = 0 are
        /// not touched.
        /// </summary>
        public const string SQL_UPDATE_UEBERSTUNDEN_SONDERKONTOSTAND_DES_MITARBEITERS_ABSCHLUSS =
@"UPDATE	TimeUeberstundenSonderkonto  
SET 	kontostand = @KONTOSTAND, 
	kommentar = @KOMMENTAR, 
	abgeschlossenUserID = @ABGESCHLOSSEN_USER_ID, 
    abgeschlossenAm = @ABGESCHLOSSEN_AM,
	geaendertUserID = @GEAENDERT_USER_ID, 
	geaendertAm = @GEAENDERT_DATUM,
	berVerfahrenAutoPause = @BER_VERF_AUTOPAUSE
WHERE id=@ID
AND aktiv = 1";

        /// <summary>
        /// 080 SQL SELECT
        /// letzte abgeschlossene Monat für das Zeitkonto
        /// </summary>
        public const string SQL_SELECT_LETZTE_MONAT_ABGESCHLOSSEN =
           @"SELECT TOP 1 zeitraumBis FROM TimeUeberstunden
WHERE userID = @USER_ID AND aktiv = 1 
ORDER BY zeitraumVon DESC";

        public const string SQL_SELECT_MONAT_ABGESCHLOSSEN =
           @"SELECT zeitraumVon 
FROM TimeUeberstunden WHERE userID = @USER_ID
AND zeitraumVon <= @ZEITPUNKT AND @ZEITPUNKT < zeitraumBis AND aktiv = 1";

        /// <summary>
        /// Month-close check against the meta table. It matches on YEAR and MONTH of monat rather
        /// than on a date range, so any day or time inside the month finds the row. Only rows with
        /// isAbschluss = 1 count, so a released month answers false here.
        /// </summary>
        public const string SQL_SELECT_MONAT_ABGESCHLOSSEN_V2 =
                    @"SELECT 1 FROM TimeUeberstundenMeta 
WHERE YEAR(monat) = @YEAR
AND MONTH(monat) = @MONTH
AND userId = @USER_ID
AND isAbschluss=1";

        /// <summary>
        /// Uses the same month match as the V2 check but returns ueberstundenAkt. With several
        /// closed meta rows for one month, GetUeberstundenAkt keeps the value of the last row read,
        /// and this text has no ORDER BY to fix which row that is.
        /// </summary>
        public const string SQL_SELECT_MONAT_UBERSTUNDEN_AKT =
        @"SELECT ueberstundenAkt FROM TimeUeberstundenMeta
WHERE YEAR(monat) = @YEAR
AND MONTH(monat) = @MONTH
AND userId = @USER_ID
AND isAbschluss=1";

        public const string SQL_SELECT_MONAT_SONDERKONTO_ABGESCHLOSSEN =
           @"SELECT id, 
                userID, 
                zeitraumVon, 
                zeitraumBis,
                abgeschlossenUserID, 
                abgeschlossenAm, 
                aktiv, 
                kommentar, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm 
FROM TimeUeberstundenSonderkonto WHERE userID = @USER_ID
AND zeitraumVon <= @ZEITPUNKT AND @ZEITPUNKT < zeitraumBis AND aktiv = 1";

        /// <summary>
        /// Releasing a closed month does not delete the standard-account row. It sets aktiv = 0,
        /// which hides the row from every lookup here that filters on aktiv = 1, and it records the
        /// release comment and tracking fields.
        /// </summary>
        public const string SQL_UPDATE_MONAT_FREIGEBEN =
@"UPDATE TimeUeberstunden
SET aktiv = 0,
    kommentar = @KOMMENTAR, 
    geaendertUserID = @GEAENDERT_USER_ID, 
    geaendertAm = @GEAENDERT_DATUM 
WHERE id = @ID";

        /// <summary>
        /// Special-account counterpart of the release update: deactivates one row by id and stores
        /// the comment and tracking fields.
        /// </summary>
        public const string SQL_UPDATE_MONAT_FREIGEBEN_SONDERKONTO =
@"UPDATE TimeUeberstundenSonderkonto
SET aktiv = 0,
    kommentar = @KOMMENTAR, 
    geaendertUserID = @GEAENDERT_USER_ID, 
    geaendertAm = @GEAENDERT_DATUM 
WHERE id = @ID";

        /// <summary>
        /// 090 SQL SELECT
        /// Anzahl der abgeschlossenen Monate für das Zeitkonto
        /// </summary>
        public const string SQL_COUNT_ABGESCHLOSSEN =
           @"SELECT COUNT(id) 
FROM TimeUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon >= @ZE_AKTIV_SEIT 
AND aktiv = 1
AND abgeschlossenUserID IS NOT NULL";

        public const string SQL_SELECT_FOLGEMONAT_ABGESCHLOSSEN =
@"SELECT id, 
                userID, 
                zeitraumVon, 
                zeitraumBis, 
                abgeschlossenUserID, 
                abgeschlossenAm, 
                aktiv, 
                kommentar, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm 
FROM TimeUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon >= @ZEITPUNKT 
AND aktiv = 1";
        public const string SQL_SELECT_FOLGEMONAT_SONDERKONTO_ABGESCHLOSSEN =
           @"SELECT id, 
                userID, 
                zeitraumVon, 
                zeitraumBis,
                abgeschlossenUserID, 
                abgeschlossenAm, 
                aktiv, 
                kommentar, 
                erstelltUserID, 
                erstelltAm, 
                geaendertUserID, 
                geaendertAm 
FROM TimeUeberstundenSonderkonto WHERE userID = @USER_ID
AND zeitraumVon >= @ZEITPUNKT AND aktiv = 1";

        /// <summary>
        /// Selects the active standard row with the latest zeitraumBis among rows that have
        /// abgeschlossenAm set. GetErsteNichtAbgeschlossenenMonat takes that row's zeitraumBis as
        /// the start of the first month not yet closed.
        /// </summary>
        public const string SQL_SELECT_ERSTEN_NICHT_ABGESCHLOSSENEN_MONAT_STANDARDKONTO =
           @"SELECT	TOP 1 	
		id, 
		userID, 
		zeitraumVon, 
		zeitraumBis,
		kontostand, 
		abgeschlossenUserID, 
		abgeschlossenAm, 
		verifiziertUserID, 
		verifiziertAm, 
		erstelltUserID, 
		erstelltAm, 
		geaendertUserID, 
		geaendertAm, 
		aktiv, 
		kommentar 
FROM	TimeUeberstunden  
WHERE	aktiv = 1 
AND userID=@USER_ID
AND abgeschlossenAm IS NOT NULL
ORDER BY zeitraumBis DESC";

        /// <summary>
        /// Special-account version of the query above, with the same closed-row filter and the same
        /// ordering by zeitraumBis descending.
        /// </summary>
        public const string SQL_SELECT_ERSTEN_NICHT_ABGESCHLOSSENEN_MONAT_SONDERKONTO =
          @"SELECT	TOP 1 	
		id, 
		userID, 
		zeitraumVon, 
		zeitraumBis,
		kontostand, 
		abgeschlossenUserID, 
		abgeschlossenAm, 
		verifiziertUserID, 
		verifiziertAm, 
		erstelltUserID, 
		erstelltAm, 
		geaendertUserID, 
		geaendertAm, 
		aktiv, 
		kommentar 
FROM	TimeUeberstundenSonderkonto  
WHERE	aktiv = 1 
AND userID=@USER_ID
AND abgeschlossenAm IS NOT NULL
ORDER BY zeitraumBis DESC";

        /// <summary>
        /// 100 SQL DELETE
        /// Shadow Überstundeneintrag löeschen
        /// </summary>
        public const string SQL_DELETE_SHADOW_UEBERSTUNDENEINTRAG =
                @"DELETE FROM TimeShadowUeberstunden 
WHERE userID = @USER_ID 
AND zeitraumVon < @ZEITRAUM_VON";

        /// <summary>
        /// SQL SELECT
        /// letzte abgeschlossene Monat für das Zeitkonto
        /// </summary>
        public const string SQL_SELECT_LETZTEN_ABGESCHLOSSENEN_MONAT_STANDARDKONTO =
            @"SELECT	TOP 1 	
		id,  
		zeitraumVon
FROM	TimeUeberstunden
WHERE   aktiv = 1 
AND userID=@USER_ID
AND abgeschlossenAm IS NOT NULL
ORDER BY zeitraumBis DESC";

        /// <summary>
        /// Newest closed meta row for the user, ordered by monat. GetErsteNichtAbgeschlossenenMonat
        /// adds one month to its monat, while GetLetztenAbgeschlossenenMonatV2 returns monat
        /// unchanged.
        /// </summary>
        public const string SQL_SELECT_LETZTEN_ABGESCHLOSSENEN_MONAT_STANDARDKONTO_V2 =
         @"SELECT	TOP 1 	
		id,  
		monat
FROM	TimeUeberstundenMeta
WHERE   isAbschluss = 1 
AND userID=@USER_ID
ORDER BY monat DESC";

        public const string SQL_SELECT_UEBERSTUNDENEINTRAEGE_IM_ZEITRAUM =
            @"SELECT	calendarEntryID, 
		entryStart,
		overTimeMinutes
FROM	        CalendarEntry 
CROSS APPLY (SELECT TOP 1 changeDateTime, calendarEntryChangeTypeID 
                    FROM  CalendarEntryChange 
                    WHERE CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
                    AND calendarEntryChangeTypeID <> 'RECALCULATION' 
                        AND calendarEntryChangeTypeID <> 'VIEW' 
                        AND calendarEntryChangeTypeID <> 'CHANGE' 
                    order by changeDateTime desc) fff
CROSS APPLY (SELECT calendarEntryTypeID, calendarEntryClassID 
                    FROM  CalendarEntryType 
                    WHERE CalendarEntry.calendarEntryTypeID = CalendarEntryType.calendarEntryTypeID)  ggg    
WHERE   userID = @USER_ID  
AND ggg.calendarEntryClassID = @CLASSS_ID
AND CalendarEntry.entryStart <= @MONAT_ENDE
AND CalendarEntry.entryEnd >= @MONAT_ANFANG
AND (fff.calendarEntryChangeTypeID = 'APPROVAL' OR fff.calendarEntryChangeTypeID = 'CANCELAPPLICATION')";


        /// <summary>
        /// Uses the same approval filter and window overlap as above, for one user. It returns all
        /// columns FillItem needs and covers the four classes ZE_MOD_ABSENCE_DAYS,
        /// ZE_MOD_AUSZAHLUNG, ZE_GUT_SCHRIFT and ZE_REDUZIERUNG. GetPaymentsAndLeisureBalancing
        /// picks it for art Alle when surcharges are off. An entry with no qualifying change drops
        /// out entirely, because CROSS APPLY yields no row for it.
        /// </summary>
        public const string SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN =
@"SELECT calendarEntryID, 
		entryStart,
		entryEnd,
		overTimeMinutes,
		userID,
		isOverTimeCustom,
		fff.changerUserID as changerID, 
		fff.changeDateTime as changeDate,
		ggg.calendarEntryTypeID,
		ggg.calendarEntryType,
		ggg.calendarEntryClassID,
		ggg.calendarEntryDayTimeID,
		comment
FROM	        CalendarEntry 
CROSS APPLY (SELECT TOP 1 changeDateTime, calendarEntryChangeTypeID, changerUserID 
                    FROM  CalendarEntryChange 
                    WHERE CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
                    AND calendarEntryChangeTypeID <> 'RECALCULATION' 
                        AND calendarEntryChangeTypeID <> 'VIEW' 
                        AND calendarEntryChangeTypeID <> 'CHANGE' 
                    order by changeDateTime desc) fff
CROSS APPLY (SELECT calendarEntryTypeID, calendarEntryType, calendarEntryClassID, calendarEntryDayTimeID 
                    FROM  CalendarEntryType 
                    WHERE CalendarEntry.calendarEntryTypeID = CalendarEntryType.calendarEntryTypeID)  ggg    
WHERE   userID = @USER_ID  
AND (ggg.calendarEntryClassID = 'ZE_MOD_ABSENCE_DAYS' OR ggg.calendarEntryClassID = 'ZE_MOD_AUSZAHLUNG' 
    OR ggg.calendarEntryClassID = 'ZE_GUT_SCHRIFT' OR ggg.calendarEntryClassID = 'ZE_REDUZIERUNG')
AND CalendarEntry.entryStart <= @MONAT_ENDE
AND CalendarEntry.entryEnd >= @MONAT_ANFANG
AND (fff.calendarEntryChangeTypeID = 'APPROVAL' OR fff.calendarEntryChangeTypeID = 'CANCELAPPLICATION')";



        public const string SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN_ALLE_MITARBEITER =
 @"SELECT	calendarEntryID, 
		entryStart,
		entryEnd,
		overTimeMinutes,
		userID,
		isOverTimeCustom,
		fff.changerUserID as changerID, 
		fff.changeDateTime as changeDate,
		ggg.calendarEntryTypeID,
		ggg.calendarEntryType,
		ggg.calendarEntryClassID,
		ggg.calendarEntryDayTimeID,
		comment
FROM	        CalendarEntry 
CROSS APPLY (SELECT TOP 1 changeDateTime, calendarEntryChangeTypeID, changerUserID 
                    FROM  CalendarEntryChange 
                    WHERE CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
                    AND calendarEntryChangeTypeID <> 'RECALCULATION' 
                        AND calendarEntryChangeTypeID <> 'VIEW' 
                        AND calendarEntryChangeTypeID <> 'CHANGE' 
                    order by changeDateTime desc) fff
CROSS APPLY (SELECT calendarEntryTypeID, calendarEntryType, calendarEntryClassID, calendarEntryDayTimeID 
                    FROM  CalendarEntryType 
                    WHERE CalendarEntry.calendarEntryTypeID = CalendarEntryType.calendarEntryTypeID)  ggg    
WHERE   (ggg.calendarEntryClassID = 'ZE_MOD_ABSENCE_DAYS' OR ggg.calendarEntryClassID = 'ZE_MOD_AUSZAHLUNG' 
    OR ggg.calendarEntryClassID = 'ZE_GUT_SCHRIFT' OR ggg.calendarEntryClassID = 'ZE_REDUZIERUNG')
AND CalendarEntry.entryStart <= @MONAT_ENDE
AND CalendarEntry.entryEnd >= @MONAT_ANFANG
AND (fff.calendarEntryChangeTypeID = 'APPROVAL' OR fff.calendarEntryChangeTypeID = 'CANCELAPPLICATION')";


        /// <summary>
        /// Per-user query for art Alle with surcharges active. It adds the four ZUSCHLAGE classes
        /// (taxable and tax-free, payout and conversion) to the four base classes.
        /// </summary>
        public const string SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN_MITZUSCHLAGE =
@"SELECT calendarEntryID, 
		entryStart,
		entryEnd,
		overTimeMinutes,
		userID,
		isOverTimeCustom,
		fff.changerUserID as changerID, 
		fff.changeDateTime as changeDate,
		ggg.calendarEntryTypeID,
		ggg.calendarEntryType,
		ggg.calendarEntryClassID,
		ggg.calendarEntryDayTimeID,
		comment
FROM	CalendarEntry 
CROSS APPLY (SELECT TOP 1 changeDateTime, calendarEntryChangeTypeID, changerUserID 
                    FROM  CalendarEntryChange 
                    WHERE CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
                    AND calendarEntryChangeTypeID <> 'RECALCULATION' 
                        AND calendarEntryChangeTypeID <> 'VIEW' 
                        AND calendarEntryChangeTypeID <> 'CHANGE' 
                    order by changeDateTime desc) fff
CROSS APPLY (SELECT calendarEntryTypeID, calendarEntryType, calendarEntryClassID, calendarEntryDayTimeID 
                    FROM  CalendarEntryType 
                    WHERE CalendarEntry.calendarEntryTypeID = CalendarEntryType.calendarEntryTypeID)  ggg    
WHERE   userID = @USER_ID  
AND (ggg.calendarEntryClassID = 'ZE_MOD_ABSENCE_DAYS' OR ggg.calendarEntryClassID = 'ZE_MOD_AUSZAHLUNG' 
    OR ggg.calendarEntryClassID = 'ZE_GUT_SCHRIFT' OR ggg.calendarEntryClassID = 'ZE_REDUZIERUNG' 
    OR ggg.calendarEntryClassID = 'ZUSCHLAGE_TAX_AUS' OR ggg.calendarEntryClassID = 'ZUSCHLAGE_FREE_AUS' 
    OR ggg.calendarEntryClassID = 'ZUSCHLAGE_TAX_CONV' OR ggg.calendarEntryClassID = 'ZUSCHLAGE_FREE_CONV')
AND CalendarEntry.entryStart <= @MONAT_ENDE
AND CalendarEntry.entryEnd >= @MONAT_ANFANG
AND ( fff.calendarEntryChangeTypeID = 'APPROVAL' OR fff.calendarEntryChangeTypeID = 'CANCELAPPLICATION')";



        public const string SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN_ALLE_MITARBEITER_MITZUSCHLAGE =
 @"SELECT	calendarEntryID, 
		entryStart,
		entryEnd,
		overTimeMinutes,
		userID,
		isOverTimeCustom,
		fff.changerUserID as changerID, 
		fff.changeDateTime as changeDate,
		ggg.calendarEntryTypeID,
		ggg.calendarEntryType,
		ggg.calendarEntryClassID,
		ggg.calendarEntryDayTimeID,
		comment
FROM	CalendarEntry 
CROSS APPLY (SELECT TOP 1 changeDateTime, calendarEntryChangeTypeID, changerUserID 
                    FROM  CalendarEntryChange 
                    WHERE CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
                    AND calendarEntryChangeTypeID <> 'RECALCULATION' 
                        AND calendarEntryChangeTypeID <> 'VIEW' 
                        AND calendarEntryChangeTypeID <> 'CHANGE' 
                    order by changeDateTime desc) fff
CROSS APPLY (SELECT calendarEntryTypeID, calendarEntryType, calendarEntryClassID, calendarEntryDayTimeID 
                    FROM  CalendarEntryType 
                    WHERE CalendarEntry.calendarEntryTypeID = CalendarEntryType.calendarEntryTypeID)  ggg    
WHERE (ggg.calendarEntryClassID = 'ZE_MOD_ABSENCE_DAYS' OR ggg.calendarEntryClassID = 'ZE_MOD_AUSZAHLUNG' 
    OR ggg.calendarEntryClassID = 'ZE_GUT_SCHRIFT' OR ggg.calendarEntryClassID = 'ZE_REDUZIERUNG' 
    OR ggg.calendarEntryClassID = 'ZUSCHLAGE_TAX_AUS' OR ggg.calendarEntryClassID = 'ZUSCHLAGE_FREE_AUS' 
    OR ggg.calendarEntryClassID = 'ZUSCHLAGE_TAX_CONV' OR ggg.calendarEntryClassID = 'ZUSCHLAGE_FREE_CONV')
AND CalendarEntry.entryStart <= @MONAT_ENDE
AND CalendarEntry.entryEnd >= @MONAT_ANFANG
AND (fff.calendarEntryChangeTypeID = 'APPROVAL' OR fff.calendarEntryChangeTypeID = 'CANCELAPPLICATION')";

        public const string SQL_SELECT_UEBERSTUNDENEINTRAEGE =
@"SELECT	calendarEntryID, 
		entryStart,
		entryEnd,
		overTimeMinutes,
		userID,
		isOverTimeCustom,
		fff.changerUserID as changerID, 
		fff.changeDateTime as changeDate,
		ggg.calendarEntryTypeID,
		ggg.calendarEntryType,
		ggg.calendarEntryClassID,
		ggg.calendarEntryDayTimeID,
		comment
FROM	        CalendarEntry 
CROSS APPLY (SELECT TOP 1 changeDateTime, calendarEntryChangeTypeID, changerUserID 
                    FROM  CalendarEntryChange 
                    WHERE CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
                    AND calendarEntryChangeTypeID <> 'RECALCULATION' 
                        AND calendarEntryChangeTypeID <> 'VIEW' 
                        AND calendarEntryChangeTypeID <> 'CHANGE' 
                    order by changeDateTime desc) fff
CROSS APPLY (SELECT calendarEntryTypeID, calendarEntryType, calendarEntryClassID, calendarEntryDayTimeID 
                    FROM  CalendarEntryType 
                    WHERE CalendarEntry.calendarEntryTypeID = CalendarEntryType.calendarEntryTypeID)  ggg    
WHERE   userID = @USER_ID  
AND ggg.calendarEntryClassID = @CLASSS_ID
AND CalendarEntry.entryStart <= @MONAT_ENDE
AND CalendarEntry.entryEnd >= @MONAT_ANFANG
AND (fff.calendarEntryChangeTypeID = 'APPROVAL' OR fff.calendarEntryChangeTypeID = 'CANCELAPPLICATION')";

        public const string SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_MITARBEITER =
@"SELECT	calendarEntryID, 
		entryStart,
		entryEnd,
		overTimeMinutes,
		userID,
		isOverTimeCustom,
		fff.changerUserID as changerID, 
		fff.changeDateTime as changeDate,
		ggg.calendarEntryTypeID,
		ggg.calendarEntryType,
		ggg.calendarEntryClassID,
		ggg.calendarEntryDayTimeID,
		comment
FROM CalendarEntry 
CROSS APPLY (SELECT TOP 1 changeDateTime, calendarEntryChangeTypeID, changerUserID 
                    FROM CalendarEntryChange 
                    WHERE CalendarEntry.calendarEntryID = CalendarEntryChange.calendarEntryID
                    AND calendarEntryChangeTypeID <> 'RECALCULATION' 
                        AND calendarEntryChangeTypeID <> 'VIEW' 
                        AND calendarEntryChangeTypeID <> 'CHANGE' 
                    order by changeDateTime desc) fff
CROSS APPLY (SELECT calendarEntryTypeID, calendarEntryType, calendarEntryClassID, calendarEntryDayTimeID 
                    FROM CalendarEntryType 
                    WHERE CalendarEntry.calendarEntryTypeID = CalendarEntryType.calendarEntryTypeID)  ggg    
WHERE   ggg.calendarEntryClassID = @CLASSS_ID
AND CalendarEntry.entryStart <= @MONAT_ENDE
AND CalendarEntry.entryEnd >= @MONAT_ANFANG
AND (fff.calendarEntryChangeTypeID = 'APPROVAL' OR fff.calendarEntryChangeTypeID = 'CANCELAPPLICATION')";

        public const string SQL_SELECT_VERFALL =
               @"SELECT TOP 1 * FROM TimeUeberstunden  
WHERE userID = @USER_ID 
AND zeitraumVon <= @ZEITPUNKT 
AND @ZEITPUNKT < zeitraumBis 
AND aktiv = 1
ORDER BY abgeschlossenAm DESC";

        /// <summary>
        /// Writes the expiry data onto one standard row by id. UpdateVerfallenDaten fills the three
        /// amounts as whole seconds, not hours.
        /// </summary>
        public const string SQL_UPDATE_VERFALL_DATEN =
                    @"UPDATE TimeUeberstunden SET IstVerfallen = @IST_VERFALLEN, IstGekappt = @IST_GEKAPPT, Verfall = @VERFALL,
Gekappt = @GEKAPPT, VerfallKontoMax = @VERFALL_KONTO_MAX WHERE id = @ID";

        /// <summary>
        /// Inserts one row per day of a month close, linked to its meta row through metaId.
        /// SetMonatsabschlussProTag fills the durations (soll, ist, autoPause and the four totals)
        /// as seconds.
        /// </summary>
        public const string SQL_INSERT_UEBERSTUNDEN_PRO_TAG =
@"INSERT INTO TimeUeberstundenProTag (
                metaId, 
                kw, 
                date, 
                von, 
                bis, 
                autoPause, 
                typeId, 
                typeText, 
                hinweis, 
                soll, 
                ist, 
                keineAZ, 
                anwesenheit, 
                anwesenheitDetail, 
                abwesenheit, 
                abwesenheitDetail, 
                feiertagName, 
                isKorrektur, 
                totalAbgefeiert, 
                totalAusgezahlt, 
                totalGutschrift, 
                totalReduzierung) 
VALUES (
                @META_ID, 
                @KW, 
                @DATE, 
                @VON, 
                @BIS, 
                @AUTO_PAUSE, 
                @TYPE_ID, 
                @TYPE_TEXT, 
                @HINWEIS, 
                @SOLL, 
                @IST, 
                @KEINE_AZ, 
                @ANWESENHEIT, 
                @ANWESENHEIT_DETAIL, 
                @ABWESENHEIT, 
                @ABWESENHEIT_DETAIL, 
                @FEIERTAG_NAME, 
                @IS_KORREKTUR, 
                @TOTAL_ABGEFEIERT, 
                @TOTAL_AUSGEZAHLT, 
                @TOTAL_GUTSCHRIFT, 
                @TOTAL_REDUZIERUNG)";

        public const string SQL_SELECT_ID_DES_MITARBEITERS_MONAT =
@"SELECT id 
FROM TimeUeberstundenMeta 
WHERE userID = @USER_ID 
AND monat = @ZEITPUNKT 
AND isAbschluss = 1";

        /// <summary>
        /// Inserts one month-close meta row and returns its identity through SCOPE_IDENTITY in the
        /// same batch. SetMonatsabschlussMeta sends working times as seconds, most overtime figures
        /// as floats and leave figures as decimals.
        /// </summary>
        public const string SQL_INSERT_TIMEUBERSTUNDEN_META =
@"INSERT INTO TimeUeberstundenMeta(
                userId, 
                abschlussDate, 
                isAbschluss, 
                lcid, 
                abgeschlossenVon, 
                mitarbeiterName, 
                monat, 
                personalnummer, 
                abteilung, 
                firma, 
                istAZ, 
                sollAZ, 
                feiertage, 
                autoPauseAbzuege, 
                abwTage, 
                pauseZeit, 
                ueberstundenMax, 
                ueberstundenAkt, 
                ueberstundenIsVerfall, 
                ueberstundenVerfall, 
                minusDiffAnrechnen, 
                ueberstundenIsGekappt, 
                ueberstundenGekappt, 
                ueberstundenktoMax, 
                ueberstundenktoIsGek, 
                ueberstundenktoGekRest, 
                ueberstundenAuszAZ, 
                ueberstundenGutsch, 
                ueberstundenReduz, 
                ueberstundenAbfeAZ, 
                ausZuschlageTax, 
                ausZuschlageTaxFree, 
                zuschlageBezahlenTax, 
                zuschlageBezahlenTaxFree, 
                urlaubRestVorjahr, 
                urlaubJahr, 
                urlaubSonder, 
                urlaubGenehmigtAkt, 
                urlaubGenehmigtRest, 
                urlaubBeantragt, 
                urlaubGesamtanspruch, 
                urlaubRest, 
                kommentar, 
                isZuschlagAktiv) 
VALUES(
                @USER_ID, 
                @ABSCHLUSS_DATE, 
                @IS_ABSCHLUSS, 
                @LCID, 
                @ABGESCHLOSSEN_VON, 
                @MITARBEITER_NAME, 
                @MONAT, 
                @PERSONALNUMMER, 
                @ABTEILUNG, 
                @FIRMA, 
                @IST_AZ, 
                @SOLL_AZ, 
                @FEIERTAGE, 
                @AUTO_PAUSE_ABZUEGE, 
                @ABW_TAGE, 
                @PAUSE_ZEIT, 
                @UEBERSTUNDEN_MAX, 
                @UEBERSTUNDEN_AKT, 
                @UEBERSTUNDEN_IS_VERFALL, 
                @UEBERSTUNDEN_VERFALL, 
                @MINUS_DIFF_ANRECHNEN, 
                @UEBERSTUNDEN_IS_GEKAPPT, 
                @UEBERSTUNDEN_GEKAPPT, 
                @UEBERSTUNDENKTO_MAX, 
                @UEBERSTUNDENKTO_IS_GEK, 
                @UEBERSTUNDENKTO_GEK_REST, 
                @UEBERSTUNDEN_AUSZ_AZ, 
                @UEBERSTUNDEN_GUTSCH, 
                @UEBERSTUNDEN_REDUZ, 
                @UEBERSTUNDEN_ABFE_AZ, 
                @UAS_ZUSCHLAGE_TAX, 
                @UAS_ZUSCHLAGE_TAX_FREE, 
                @ZUSCHLAGE_BEZAHLEN_TAX, 
                @ZUSCHLAGE_BEZAHLEN_TAX_FREE, 
                @URLAUB_REST_VORJAHR, 
                @URLAUB_JAHR, 
                @URLAUB_SONDER, 
                @URLAUB_GENEHMIGT_AKT, 
                @URLAUB_GENEHMIGT_REST, 
                @URLAUB_BEANTRAGT, 
                @URLAUB_GESAMTANSPRUCH, 
                @URLAUB_REST, 
                @KOMMENTAR, 
                @IS_ZUSCHLAG_AKTIV); 
SELECT SCOPE_IDENTITY();";

        /// <summary>
        /// Newest meta row for a year and month by id, whether or not isAbschluss is still set. A
        /// released month is therefore returned too, with its flag false.
        /// </summary>
        public const string SQL_SELECT_TIMEUEBERSTUNDEN_META =
@"SELECT TOP 1 * FROM TimeUeberstundenMeta 
WHERE YEAR(monat) = @YEAR 
AND MONTH(monat) = @MONTH 
AND userId = @USER_ID 
ORDER BY id DESC";

        /// <summary>
        /// All day rows of one meta row, ordered by date so the list comes back in day order.
        /// </summary>
        public const string SQL_SELECT_TIMEUEBERSTUNDEN_PRO_TAG =
@"SELECT * FROM TimeUeberstundenProTag 
WHERE metaId = @META_ID 
ORDER BY date ASC";

        /// <summary>
        /// Release in the meta table: clears isAbschluss and records who released the month, when,
        /// and with which comment. The row itself and its day rows stay.
        /// </summary>
        public const string SQL_UPDATE_MONAT_FREIGEBEN_META =
@"UPDATE TimeUeberstundenMeta
SET isAbschluss = 0,
    kommentar = @KOMMENTAR, 
    freigebenVon = @FREIGEBEN_USER_ID, 
    freigebenAm = @FREIGEBEN_DATUM 
WHERE id = @ID";

        /// <summary>
        /// One surcharge amount per row, identified by meta id, period, date and combination. The
        /// date column is bracketed in the column list.
        /// </summary>
        public const string SQL_INSERT_EIN_TAG_ZUSCHLAGE =
@"INSERT INTO TimeUeberstundenZuschlage (
                metaId, 
                period, 
                [date], 
                zuschlagComb, 
                value, 
                isTaxFree) 
VALUES (
                @META_ID, 
                @PERIOD, 
                @DATE, 
                @COMB, 
                @VALUE, 
                @IS_TAX_FREE)";

        /// <summary>
        /// All surcharge rows of one meta row, ordered by date.
        /// </summary>
        public const string SQL_SELECT_ZUSCHLAGE_PRO_TAG =
@"SELECT * FROM TimeUeberstundenZuschlage 
WHERE metaId = @META_ID 
ORDER BY [date] ASC";

        /// <summary>
        /// Stores the expiry and capping results of one month on the standard row datenId. The
        /// three amounts arrive in hours, are multiplied by 3600 and cast to int. For example, 2.5
        /// hours becomes 9000 seconds. Any failure reaches the caller through the rethrow, and the
        /// connection is closed in finally either way.
        /// </summary>
        public static void UpdateVerfallenDaten(UeberstundenMonatswerte daten, ulong datenId)
        {
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            // Each call builds its own connection from the shared connection string. The finally
            // block closes it whether the statement succeeds or not.
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_UPDATE_VERFALL_DATEN;


                // The int cast truncates toward zero: 1.9999 hours is 7199.64 seconds and is
                // stored as 7199.
                command.Parameters.Add("@VERFALL", SqlDbType.Int).Value = (int)(daten.Verfallen * 60 * 60);
                command.Parameters.Add("@GEKAPPT", SqlDbType.Int).Value = (int)(daten.Gekappt * 60 * 60);
                command.Parameters.Add("@VERFALL_KONTO_MAX", SqlDbType.Int).Value = (int)(daten.Verfall_KontoMax * 60 * 60);
                command.Parameters.Add("@IST_VERFALLEN", SqlDbType.Bit).Value = daten.IstVerfallen;
                command.Parameters.Add("@IST_GEKAPPT", SqlDbType.Bit).Value = daten.IstGekappt;
                command.Parameters.Add("@ID", SqlDbType.BigInt).Value = datenId;

                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                connection.Close();
            }

        }
        /// <summary>
        /// Reads the expiry record of the standard row covering monat into a StringHashMap and
        /// returns null when no active row covers that point. Verfall, Gekappt and Verfall_KontoMax
        /// come back as the stored seconds, or null, and are not converted back to hours.
        /// kontostand comes back as a TimeSpan built from ticks.
        /// </summary>
        public static StringHashMap GetVerfallenDaten(ulong mitarbeiterId, DateTime monat)
        {
            StringHashMap StringHashMapResult = null;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_VERFALL;

                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;
                connection.Open();

                var reader = command.ExecuteReader();
                // TOP 1 limits this loop to one pass. The map is created only inside it, which is
                // why "no row" yields null rather than an empty map.
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        StringHashMapResult = new StringHashMap();

                        StringHashMapResult.Add("id", reader["id"].ToULongOrDefault());
                        StringHashMapResult.Add("Verfall", reader["Verfall"].ToIntOrNull());
                        StringHashMapResult.Add("Gekappt", reader["Gekappt"].ToIntOrNull());
                        // The map key is Verfall_KontoMax while the column is VerfallKontoMax, so
                        // callers must use the key as spelled here.
                        StringHashMapResult.Add("Verfall_KontoMax", reader["VerfallKontoMax"].ToIntOrNull());
                        StringHashMapResult.Add("IstVerfallen", reader["IstVerfallen"].ToBoolOrDefault(false));
                        StringHashMapResult.Add("IstGekappt", reader["IstGekappt"].ToBoolOrDefault(false));
                        // The balance is stored as ticks. The direct Int64 unboxing requires a
                        // non-NULL bigint value in that column.
                        var k = (Int64)reader["kontostand"];
                        TimeSpan kontostand = default(TimeSpan);
                        kontostand = new TimeSpan(k);
                        StringHashMapResult.Add("kontostand", kontostand);
                        // The closing user and time are added only when set, so the map for an
                        // open month lacks these keys entirely instead of holding null.
                        var UserId = reader["abgeschlossenUserID"];
                        if (UserId != DBNull.Value)
                        {
                            StringHashMapResult.Add("abgeschlossenUserID", (Int64)UserId);
                        }

                        var amObj = reader["abgeschlossenAm"];
                        if (amObj != DBNull.Value)
                        {
                            DateTime am = (DateTime)amObj;
                            StringHashMapResult.Add("abgeschlossenAm", am);
                        }
                        // A direct string cast: a NULL kommentar raises InvalidCastException,
                        // which leaves the method through the rethrow below.
                        var kommentar = (string)reader["kommentar"];
                        StringHashMapResult.Add("kommentar", kommentar);
                    }

                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                connection.Close();
            }
            return StringHashMapResult;
        }
        /// <summary>
        /// Loads approved overtime-related calendar entries within a date window, for one employee
        /// or, when mitarbeiter is null, for everyone. These include time off, payouts, credits,
        /// reductions and, with surcharges active, surcharge entries. The art value selects the
        /// query text and, for a single art, the class code. nurMit0Stunden keeps only entries
        /// whose OverTimeMinutes is 0. Errors are logged and the entries read so far are returned,
        /// so an empty list can mean either no data or a failure.
        /// </summary>
        public static ObservableCollection<CalendarEntry> GetPaymentsAndLeisureBalancing(Mitarbeiter mitarbeiter
                                                                            , int UeEintragArt
                                                                            , DateTime? von
                                                                            , DateTime? bis, bool nurMit0Stunden, bool zuschlagIsAktiv)
        {
            ObservableCollection<CalendarEntry> enumerationEntries = new ObservableCollection<CalendarEntry>();

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            SqlDataReader reader;

            // Appended to every query variant so that results come in start-time order.
            string strSearchEnd = " ORDER BY CalendarEntry.entryStart ASC";

            try
            {
                command.Connection = connection;
                // Chooses the query text in two or three steps. Art Alle picks a multi-class text,
                // with or without the surcharge classes. Any other art picks the single-class
                // text. In each branch a null mitarbeiter switches to the variant without a userID
                // filter, and @USER_ID is then not added.
                if (UeEintragArt == (int)UberstundenEintragArt.Alle) // alle
                {
                    if (zuschlagIsAktiv)
                    {
                        if (mitarbeiter != null)
                        {
                            command.CommandText = SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN_MITZUSCHLAGE + strSearchEnd;
                            command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiter.ID;
                        }
                        else
                        {
                            command.CommandText = SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN_ALLE_MITARBEITER_MITZUSCHLAGE + strSearchEnd;
                        }
                    }
                    else
                    {
                        if (mitarbeiter != null)
                        {
                            command.CommandText = SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN + strSearchEnd;
                            command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiter.ID;
                        }
                        else
                        {
                            command.CommandText = SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_ARTEN_ALLE_MITARBEITER + strSearchEnd;
                        }
                    }

                }
                else
                {
                    if (mitarbeiter != null)
                    {
                        command.CommandText = SQL_SELECT_UEBERSTUNDENEINTRAEGE + strSearchEnd;
                        command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiter.ID;
                    }
                    else
                    {
                        command.CommandText = SQL_SELECT_UEBERSTUNDENEINTRAEGE_ALLE_MITARBEITER + strSearchEnd;
                    }
                }

                // Maps the art to the class code bound to @CLASSS_ID. Only the eight listed arts
                // supply it. For any other non-Alle art the single-class text runs without
                // @CLASSS_ID, SQL Server reports an undeclared variable, and the catch returns the
                // still empty list.
                if (UeEintragArt > (int)UberstundenEintragArt.Alle)
                {
                    if (UeEintragArt == (int)UberstundenEintragArt.Abfeiern) // Feiertag
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZE_MOD_ABSENCE_DAYS";
                    }
                    else if (UeEintragArt == (int)UberstundenEintragArt.Auszahlen)  // Auszahlung
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZE_MOD_AUSZAHLUNG";
                    }
                    else if (UeEintragArt == (int)UberstundenEintragArt.GutSchrift) // Gut
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZE_GUT_SCHRIFT";
                    }
                    else if (UeEintragArt == (int)UberstundenEintragArt.Reduzierung) // Red
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZE_REDUZIERUNG";
                    }
                    else if (UeEintragArt == (int)UberstundenEintragArt.ZuschlageTaxAuszahlung) // Auszahlung Zuschlaege Taxable
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZUSCHLAGE_TAX_AUS";
                    }
                    else if (UeEintragArt == (int)UberstundenEintragArt.ZuschlageTaxFreeAuszahlung) // Auszahlung Zuschlaege Tax free
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZUSCHLAGE_FREE_AUS";
                    }
                    else if (UeEintragArt == (int)UberstundenEintragArt.ZuschlageTaxConvert) // Conversion Zuschlaege Taxable
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZUSCHLAGE_TAX_CONV";
                    }
                    else if (UeEintragArt == (int)UberstundenEintragArt.ZuschlageTaxFreeConvert) // Conversion Zuschlaege Tax free
                    {
                        command.Parameters.Add("@CLASSS_ID", SqlDbType.NVarChar).Value = "ZUSCHLAGE_FREE_CONV";
                    }
                }

                // Approval
                command.Parameters.Add("@STATUS", SqlDbType.Int).Value = 2;
                // Without explicit bounds, the window runs from three months before now to one
                // month after now. The queries keep entries that overlap the window, so an entry
                // that starts before the window and ends inside it is included.
                var vonDate = DateTime.Now.AddMonths(-3);
                if (von.HasValue) { vonDate = von.Value; }
                var bisDate = DateTime.Now.AddMonths(1);
                if (bis.HasValue) { bisDate = bis.Value; }
                command.Parameters.Add("@MONAT_ANFANG", SqlDbType.DateTime).Value = vonDate;
                command.Parameters.Add("@MONAT_ENDE", SqlDbType.DateTime).Value = bisDate;

                connection.Open();

                reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // FillItem calls MitarbeiterDB.GetUser for each row, so the cost of this
                        // loop grows with one user lookup per entry.
                        CalendarEntry item = FillItem(reader);
                        // The zero-hours filter runs after FillItem, so rows it excludes have
                        // already been fully built, including their user lookup.
                        if (nurMit0Stunden)
                        {
                            if (item.OverTimeMinutes == 0)
                            {
                                enumerationEntries.Add(item);
                            }
                        }
                        else
                        {
                            enumerationEntries.Add(item);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike most methods here, this catch does not rethrow: the error is logged and
                // the list filled so far is handed back.
                AppLogManager.Error(ex);
                return enumerationEntries;
            }
            finally
            {
                connection.Close();
            }
            return enumerationEntries;
        }

        /// <summary>
        /// ermittelt den Stand des Überstundenkontos zum angegebenen Zeitpunkt
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <returns>TimeSpans Stand des Überstundenkontos</returns>
        public static KeyValuePair<ulong, TimeSpan> GetUeberstundenkontoStandDesMitarbeitersZumMonat(ulong mitarbeiterId, DateTime monat)
        {
            // Key 0 with a zero balance is the not-found value. SetKontostandUeberstunden and
            // MonatFreigeben compare the key with 0 to decide whether a row exists.
            KeyValuePair<ulong, TimeSpan> kontostand = new KeyValuePair<ulong, TimeSpan>(0, new TimeSpan(0, 0, 0));

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                // This query has no TOP 1 but orders by abgeschlossenAm descending, and the loop
                // below keeps only the first row. Under SQL Server ordering, NULL abgeschlossenAm
                // sorts last in descending order, so a closed row wins over an unclosed one
                // covering the same point.
                command.CommandText = SQL_SELECT_STAND_DES_MITARBEITERS;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // 020
                    int zeile = 0;
                    while (reader.Read())
                    {
                        zeile++;
                        // Only the first row counts: the counter reaches 2 on the second Read and
                        // the loop ends there.
                        if (zeile > 1)
                            break;

                        // Ticks become a TimeSpan directly: 36,000,000,000 ticks is one hour.
                        kontostand = new KeyValuePair<ulong, TimeSpan>((reader["id"]).ToULongOrDefault(), TimeSpan.FromTicks((reader["kontostand"]).ToLongOrDefault()));
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                // SystemException here is the project's exception type, aliased at the top of the
                // file. It carries a message key plus the original exception as inner exception.
                throw new SystemException("FehlerDbUeberstundenGet", ex);
            }
            finally
            {
                connection.Close();
            }

            return kontostand;
        }


        /// <summary>
        /// prüft ob ein Stand des Überstundenkontos zum angegebenen Zeitpunkt exist
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <returns>prüft ob ein Stand des Überstundenkontos zum angegebenen Zeitpunkt exist</returns>
        public static bool HatUeberstundenkontoStandDesMitarbeitersZumMonat(ulong mitarbeiterId, DateTime monat)
        {
            // Uses the same query as the balance lookup. The result is true as soon as one active
            // row covers monat, whatever balance it holds, including zero.
            bool result = false;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;


                // 010 
                command.CommandText = SQL_SELECT_STAND_DES_MITARBEITERS;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // 020
                    int zeile = 0;
                    while (reader.Read())
                    {
                        zeile++;
                        if (zeile > 1)
                            break;

                        result = true;
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUeberstundenGet", ex);
            }
            finally
            {
                connection.Close();
            }

            return result;
        }

        public static TimeSpan? GetUeberstundenkontoStand(ulong mitarbeiterId, DateTime monat)
        {
            // null means no active row covers monat. That is distinct from a stored balance of
            // zero, which comes back as TimeSpan.Zero.
            TimeSpan? kontostand = null;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_STAND_DES_MITARBEITERS;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // 020
                    int zeile = 0;
                    while (reader.Read())
                    {
                        zeile++;
                        if (zeile > 1)
                            break;

                        kontostand = TimeSpan.FromTicks((reader["kontostand"]).ToLongOrDefault());
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUeberstundenGet", ex);
            }
            finally
            {
                connection.Close();
            }

            return kontostand;
        }

        /// <summary>
        /// ermittelt den Monatsstand des Überstundenkontos zum angegebenen Zeitpunkt
        /// wenn der Kontostand ermittelt werden soll, der vor der Kompensation war
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <returns>TimeSpans Stand des Überstundenkontos</returns>
        public static TimeSpan? GetOffeneMonatsStand(ulong mitarbeiterId, DateTime monat)
        {
            // Reads from the shadow table, not from the closed standard account. It takes the most
            // recently changed active shadow row covering monat, or null when there is none.
            // needRecalculation is not checked here, so a value already flagged as outdated is
            // returned as is.
            TimeSpan? kontostand = null;
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_STAND_FOR_OFFENE_MOMAT;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;

                connection.Open();
                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // 020
                    int zeile = 0;
                    while (reader.Read())
                    {
                        zeile++;
                        if (zeile > 1)
                            break;

                        kontostand = TimeSpan.FromTicks((reader["kontostand"]).ToLongOrDefault());
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUeberstundenGet", ex);
            }
            finally
            {
                connection.Close();
            }

            return kontostand;
        }

        /// <summary>
        /// ermittelt die IDs der abgeschlossenen Monatsdaten für den angegebenen Monat
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <returns>Liste der IDs aus der Datenbank</returns>
        public static List<ulong> GetMonatsIdMeta(ulong mitarbeiterId, DateTime monat)
        {
            // All matching ids are collected because several closed meta rows can exist for one
            // month. MonatFreigeben releases each of them.
            List<ulong> ergebnis = new List<ulong>();

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_ID_DES_MITARBEITERS_MONAT;

                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                // The first day of the month is passed because the meta query compares monat with
                // = rather than with a range.
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = Evrolor.Common.DateTimeUtil.GetFirstDayOfMonth(monat);

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        ergebnis.Add(reader["id"].ToULongOrDefault());
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUeberstundenGet", ex);
            }
            finally
            {
                connection.Close();
            }

            return ergebnis;
        }

        /// <summary>
        /// ermittelt die Anzahl der abgeschlossenen Standardkonten, die nach dem Aktiv-Datum abgeschlossen wurden.
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="ZeiterfassungAktivSeit">Datum des Aktiv Datums</param>
        /// <returns>Anzahl der abgeschlossenen Standardkonten, im Fehlerfall 0</returns>
        public static int GetStandardkontoAnzahl(ulong mitarbeiterId, DateTimeOffset ZeiterfassungAktivSeit)
        {
            // 0 is both the count when no month is closed and the result after a logged failure,
            // because the catch below does not rethrow.
            int result = 0;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_COUNT_ABGESCHLOSSEN;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                command.Parameters.Add("@ZE_AKTIV_SEIT", SqlDbType.DateTimeOffset).Value = ZeiterfassungAktivSeit;

                connection.Open();
                // COUNT yields an int scalar, so the unboxing cast matches. A row counts only when
                // it is active, closed by a user (abgeschlossenUserID set) and starts on or after
                // the activity date.
                result = (int)command.ExecuteScalar();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
            finally
            {
                connection.Close();
            }

            return result;
        }



        /// <summary>
        /// findet die erste nicht abgeschlossene Zeitraum des Standardüberstundenkontos
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <returns>erste nicht abgeschlossene Zeitraum des Standardüberstundenkontos</returns>
        public static DateTime? GetErsteNichtAbgeschlossenenMonat(ulong mitarbeiterId)
        {
            // Stays null when neither the standard account nor the meta table holds a closed month
            // for the user.
            DateTime? result = null;
            try
            {
                // One connection serves both lookups. The using blocks dispose reader, command and
                // connection, so no finally is needed.
                using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
                {
                    connection.Open();

                    // 010 ermittle erste zeitraumVon nach der Letztmalige abschluss,
                    // mind. muss die Aktiv-Datum angezeigt sein
                    using (var command = new SqlCommand(SQL_SELECT_ERSTEN_NICHT_ABGESCHLOSSENEN_MONAT_STANDARDKONTO, connection))
                    {
                        command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                        using (var reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                // zeitraumBis of the last closed period is its exclusive end,
                                // which is the first day of the following month, still open. A
                                // period from the first of one month to the first of the next
                                // yields that next first.
                                result = (DateTime)reader["zeitraumBis"];
                            }
                        }
                    }

                    // Fallback to the meta table for users whose closes are recorded only there.
                    if (result == null)
                    {
                        // 020 ermittle erste zeitraumVon nach der Letztmalige abschluss,
                        // mind. muss die Aktiv-Datum angezeigt sein im Neuen Tabele
                        using (var command = new SqlCommand(SQL_SELECT_LETZTEN_ABGESCHLOSSENEN_MONAT_STANDARDKONTO_V2, connection))
                        {
                            command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                            using (var reader = command.ExecuteReader())
                            {

                                if (reader.Read())
                                {
                                    // The newest closed meta month plus one month gives the first
                                    // month after it, consistent with the zeitraumBis answer of
                                    // the first lookup.
                                    result = ((DateTime)reader["monat"]).AddMonths(1);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                // Any failure in either lookup is logged and rethrown wrapped, with the method
                // name as the message key.
                throw new SystemException("GetErsteNichtAbgeschlossenenMonat", ex);
            }

            return result;
        }

        public static DateTime? GetLetztenAbgeschlossenenMonat(ulong mitarbeiterId)
        {
            // Returns zeitraumVon, the start of the latest closed standard period. The overload
            // with a long parameter further down uses another query and returns zeitraumBis, so
            // the declared type of the argument decides which date a caller gets.
            DateTime? result = null;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_LETZTEN_ABGESCHLOSSENEN_MONAT_STANDARDKONTO;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // The query is TOP 1, so this assignment happens at most once.
                        result = (DateTime)reader["zeitraumVon"];
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("Fehler_GetLetztenAbgeschlossenenMonat", ex);
            }
            finally
            {
                connection.Close();
            }

            return result;
        }

        public static DateTime? GetLetztenAbgeschlossenenMonatV2(ulong mitarbeiterId)
        {
            // Meta-table counterpart: monat of the newest closed meta row, without the one-month
            // step that GetErsteNichtAbgeschlossenenMonat applies.
            DateTime? result = null;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_LETZTEN_ABGESCHLOSSENEN_MONAT_STANDARDKONTO_V2;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        result = (DateTime)reader["monat"];
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("Fehler_GetLetztenAbgeschlossenenMonat", ex);
            }
            finally
            {
                connection.Close();
            }

            return result;
        }

        /// <summary>
        /// ermittelt Id und Kontostand des Schattenkontos zum angegebenen Monat
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <returns>"id" und "kontostand" des Schattenkontos, sonst 0</returns>
        public static StringHashMap GetKontostandSchattenArbeitszeit(long mitarbeiterId, DateTime monat)
        {
            // Returns a map with both keys whenever it returns normally. id 0 with a zero balance
            // means "no shadow row", and SetSchattenArbeitszeitsaldo uses that to choose insert
            // over update.
            StringHashMap kontostand = new StringHashMap();

            // Months after the current one get the empty answer without touching the database. The
            // current month itself is still queried.
            if (monat.Year > DateTime.Now.Year ||
                (monat.Year == DateTime.Now.Year && monat.Month > DateTime.Now.Month))
            {
                // The id must be a boxed long, because SetSchattenArbeitszeitsaldo unboxes it with
                // a long cast; a boxed int would fail that cast.
                kontostand.Add("id", long.Parse("0"));
                kontostand.Add("kontostand", default(TimeSpan));
                return kontostand;
            }

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            SqlDataReader reader;
            try
            {
                command.Connection = connection;
                // This query has no ORDER BY, so with several active shadow rows covering the
                // month, the server decides which one comes first and is used.
                command.CommandText = SQL_SELECT_SCHATTEN_KONTO_DES_MITARBEITERS;

                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                // The lookup point is the first instant of the month, the same value the shadow
                // insert writes as zeitraumVon, so the half-open range of that row always contains
                // it.
                DateTime date1 = new DateTime(monat.Year, monat.Month, 1, 0, 0, 0, 0);
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = date1;

                connection.Open();
                reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // 020
                    int zeile = 0;
                    while (reader.Read())
                    {
                        zeile++;
                        if (zeile > 1)
                            break;

                        // The id column is unboxed directly as long and must be bigint. The
                        // balance is ticks turned into a TimeSpan.
                        kontostand.Add("id", (long)reader["id"]);
                        var k = (Int64)reader["kontostand"];
                        TimeSpan ts = default(TimeSpan);
                        ts = new TimeSpan(k);
                        kontostand.Add("kontostand", ts);
                    }
                }
                else
                {
                    kontostand.Add("id", long.Parse("0"));
                    kontostand.Add("kontostand", default(TimeSpan));
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUeberstundenGet", ex);
            }
            finally
            {
                connection.Close();
            }

            return kontostand;
        }


        /// <summary>
        /// setzt den Überstundenkontostand
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <param name="stand">zu setzenden TimeSpan des Kontostandes</param>
        public static void InsertKontostandSchattenArbeitszeitsaldo(long mitarbeiterId, DateTime monat, TimeSpan stand)
        {
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_INSERT_SCHATTEN_KONTOSTAND_DES_MITARBEITERS;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                // The row spans exactly one calendar month, from the first of monat at midnight to
                // the first of the next month. GetKontostandSchattenArbeitszeit looks it up at
                // that same first instant.
                DateTime date1 = new DateTime(monat.Year, monat.Month, 1, 0, 0, 0, 0);
                command.Parameters.Add("@VON", SqlDbType.DateTime).Value = date1;
                command.Parameters.Add("@BIS", SqlDbType.DateTime).Value = date1.AddMonths(1);
                // The balance is stored as ticks: 2 hours 30 minutes becomes 90,000,000,000.
                long t = stand.Ticks;
                command.Parameters.Add("@KONTOSTAND", SqlDbType.BigInt).Value = t;
                command.Parameters.Add("@AKTIV", SqlDbType.Bit).Value = true;
                // The statement names @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID and
                // @GEAENDERT_DATUM, which are not set on these lines. This helper call before
                // execution supplies them. The insert itself writes needRecalculation as 0.
                AddTrackingDataInsert(command, null);

                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbInsertUeberstundenkontoStand", ex);
            }
            finally
            {
                connection.Close();
            }
        }


        /// <summary>
        /// Removes every shadow row, active or not, whose period starts strictly after monat. The
        /// month that contains monat keeps its row. LoeschenTimeShadowUeberstundenEintrage is the
        /// counterpart that deletes rows before a date.
        /// </summary>
        public static void DeleteKontostandSchattenArbeitszeitsaldoZukunft(long mitarbeiterId, DateTime monat)
        {
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                // Inline SQL rather than a class constant. Because the comparison is strict, a row
                // starting exactly at monat survives.
                var str = "DELETE TimeShadowUeberstunden WHERE userID=@USER_ID and zeitraumvon > @ZEITPUNKT";
                command.Connection = connection;
                command.CommandText = str;
                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;
                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("DeleteKontostandSchattenArbeitszeitsaldoZukunft", ex);
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// setzt den Kontostand des Schattenkontos
        /// </summary>
        /// <param name="stand">zu setzenden TimeSpan des Kontostandes</param>
        /// <param name="kontostandId">Id des Eintrags im Schattenkonto</param>
        private static void UpdateKontostandSchattenArbeitszeitsaldot(TimeSpan stand, long kontostandId)
        {
            // Writing a balance also sets needRecalculation to 0 in the same statement; this is
            // how a recalculated value marks itself as current. Rows with aktiv = 0 are not
            // updated.
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_UPDATE_SCHATTEN_KONTOSTAND_DES_MITARBEITERS;

                long t = stand.Ticks;
                command.Parameters.Add("@KONTOSTAND", SqlDbType.BigInt).Value = t;
                command.Parameters.Add("@ID", SqlDbType.BigInt).Value = kontostandId;
                // Tracking Zwai für Update
                AddTrackingDataUpdate(command);
                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUpdateUeberstundenkontoStand", ex);
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// erfragt ob eine kommende Änderung das Recalculieren notwendig macht
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <returns>true, wenn neu berechnet werden muss</returns>
        public static bool NeedRecalculation(ulong mitarbeiterId, DateTime monat)
        {
            // Stays false when no shadow row covers monat, so a missing row is not reported as
            // needing recalculation.
            bool result = false;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_NEED_RECALCULATION;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // 020
                    int zeile = 0;
                    while (reader.Read())
                    {
                        zeile++;
                        if (zeile > 1)
                            break;

                        // Only the first row counts: with ORDER BY geaendertAm DESC, that is the
                        // most recently changed shadow row.
                        result = (reader["needRecalculation"]).ToBoolOrDefault(false);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbMeedRecalculation", ex);
            }
            finally
            {
                connection.Close();
            }

            return result;
        }


        public static DateTime? GetLetztenAbgeschlossenenMonat(long userId)
        {
            // Latest active standard row by zeitraumVon, closed or not, returning that row's
            // zeitraumBis, the exclusive end of its period. Because of TOP 1 the loop assigns at
            // most once, and the result is null when the user has no active row.
            DateTime? monat = null;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_LETZTE_MONAT_ABGESCHLOSSEN;

                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = userId;
                connection.Open();
                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        monat = (DateTime)reader["zeitraumBis"];
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDGetLetztenAbgeschlossenenMonat", ex);
            }
            finally
            {
                connection.Close();
            }

            return monat;
        }

        public static bool IsMonatAbgeschlossen(ulong mitarbeiterId, DateTime monat)
        {
            // True when any active standard row covers monat. The query does not look at
            // abgeschlossenAm, so a row without a closing timestamp counts as closed too.
            bool istAbgeschlossen = false;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_MONAT_ABGESCHLOSSEN;

                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = monat;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // abgeschlossen
                    while (reader.Read())
                    {
                        // Any returned row sets the flag; the loop does nothing else with the
                        // data.
                        istAbgeschlossen = true;
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUeberstundenGet", ex);
            }
            finally
            {
                connection.Close();
            }

            return istAbgeschlossen;
        }

        public static bool IsMonatAbgeschlossen_V2(ulong mitarbeiterId, DateTime monat)
        {
            // The V2 check asks the meta table, where only isAbschluss = 1 rows match, instead of
            // the standard account.
            bool istAbgeschlossen = false;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_MONAT_ABGESCHLOSSEN_V2;

                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                command.Parameters.Add("@YEAR", SqlDbType.Int).Value = monat.Year;
                command.Parameters.Add("@MONTH", SqlDbType.Int).Value = monat.Month;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    // HasRows alone gives the answer without reading a row. Year and month are
                    // compared separately, so the day and time inside monat do not matter.
                    istAbgeschlossen = true;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbIsMonatAbgeschlossen_V2", ex);
            }
            finally
            {
                connection.Close();
            }

            return istAbgeschlossen;
        }

        public static double? GetUeberstundenAkt(ulong mitarbeiterId, DateTime monat)
        {
            // null means either no closed meta row for that month or a logged failure. Callers
            // cannot tell the two apart.
            double? ueberstundenAkt = null;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_MONAT_UBERSTUNDEN_AKT;
                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                command.Parameters.Add("@YEAR", SqlDbType.Int).Value = monat.Year;
                command.Parameters.Add("@MONTH", SqlDbType.Int).Value = monat.Month;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // 0 is passed as the default for the conversion. With several closed rows,
                        // the last one read wins.
                        ueberstundenAkt = reader["ueberstundenAkt"].ToDoubleOrDefault(0);
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is not rethrown here; the caller sees null, the same as when no row
                // exists.
                AppLogManager.Error(ex);
                ueberstundenAkt = null;
            }
            finally
            {
                connection.Close();
            }
            return ueberstundenAkt;
        }

        /// <summary>
        /// setzt den Überstundenkontostand
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <param name="newStand">zu setzenden TimeSpan des Kontostandes</param>
        public static ulong SetKontostandUeberstunden(ulong mitarbeiterId, DateTime monat, double newStand, string kommentar)
        {
            // Update-or-insert. If an active standard row covers monat, its balance and comment
            // are overwritten; otherwise a one-month row starting on the first of monat is
            // inserted. newStand is in hours and stored as ticks. The method returns the id of the
            // row written. The lookup and the write run on separate connections without a
            // transaction.
            ulong id;
            // Key 0 from the lookup means no active row covers monat.
            ulong v_id = GetUeberstundenkontoStandDesMitarbeitersZumMonat(mitarbeiterId, monat).Key;

            if (v_id != 0ul)
            {
                UpdateUeberstundenkontoStandDesMitarbeitersZumMonat(v_id, newStand, kommentar);
                id = v_id;
            }
            else
            {
                id = InsertUeberstundenkontoStandDesMitarbeitersZumMonat(mitarbeiterId, monat, newStand, kommentar);
            }

            // Either the existing row's id or the identity of the new row. It is 0 only if the
            // insert returned no identity.
            return id;
        }


        /// <summary>
        /// Writes all day rows of a month close under one transaction. Parameters are declared once
        /// and only their values change per day. The first failing insert rolls everything back and
        /// throws, and the commit follows the last row. An empty list commits an empty transaction.
        /// The meta row must already exist, since every day row carries angefuegteMetaID.
        /// </summary>
        public static void SetMonatsabschlussProTag(List<Evrolor.Common.Core.ZeitbuchungMonatsabschluss> zeitbuchungMonatsabschluss, long angefuegteMetaID)
        {
            using (var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                using (var trans = conn.BeginTransaction())
                {
                    using (var command = new SqlCommand())
                    {
                        command.Connection = conn;
                        command.Transaction = trans;
                        command.CommandTimeout = MyCommandTimeout;

                        command.CommandText = SQL_INSERT_UEBERSTUNDEN_PRO_TAG;

                        // Declaring the parameters once outside the loop lets every iteration
                        // reuse the same command; each value must be reassigned per day or the
                        // previous day's value would be sent again.
                        command.Parameters.Add("@META_ID", SqlDbType.BigInt);
                        command.Parameters.Add("@KW", SqlDbType.Int);
                        command.Parameters.Add("@DATE", SqlDbType.DateTime);
                        command.Parameters.Add("@VON", SqlDbType.DateTimeOffset);
                        command.Parameters.Add("@BIS", SqlDbType.DateTimeOffset);
                        command.Parameters.Add("@AUTO_PAUSE", SqlDbType.BigInt);
                        command.Parameters.Add("@TYPE_ID", SqlDbType.Int);
                        command.Parameters.Add("@TYPE_TEXT", SqlDbType.NVarChar);
                        command.Parameters.Add("@HINWEIS", SqlDbType.NVarChar);
                        command.Parameters.Add("@SOLL", SqlDbType.Int);
                        command.Parameters.Add("@IST", SqlDbType.Int);
                        command.Parameters.Add("@KEINE_AZ", SqlDbType.Bit);
                        command.Parameters.Add("@ANWESENHEIT", SqlDbType.Bit);
                        command.Parameters.Add("@ANWESENHEIT_DETAIL", SqlDbType.NVarChar);
                        command.Parameters.Add("@ABWESENHEIT", SqlDbType.Bit);
                        command.Parameters.Add("@ABWESENHEIT_DETAIL", SqlDbType.NVarChar);
                        command.Parameters.Add("@FEIERTAG_NAME", SqlDbType.NVarChar);
                        command.Parameters.Add("@IS_KORREKTUR", SqlDbType.Bit);
                        command.Parameters.Add("@TOTAL_ABGEFEIERT", SqlDbType.BigInt);
                        command.Parameters.Add("@TOTAL_AUSGEZAHLT", SqlDbType.BigInt);
                        command.Parameters.Add("@TOTAL_GUTSCHRIFT", SqlDbType.BigInt);
                        command.Parameters.Add("@TOTAL_REDUZIERUNG", SqlDbType.BigInt);

                        foreach (var monatsabschluss in zeitbuchungMonatsabschluss)
                        {
                            command.Parameters["@META_ID"].Value = angefuegteMetaID;
                            command.Parameters["@KW"].Value = monatsabschluss.KW;
                            command.Parameters["@DATE"].Value = monatsabschluss.Tag;
                            // Missing start or end times become DBNull; present ones are sent as
                            // DateTimeOffset values.
                            if (monatsabschluss.Von.HasValue)
                            {
                                command.Parameters["@VON"].Value = monatsabschluss.Von;
                            }
                            else
                            {
                                command.Parameters["@VON"].Value = DBNull.Value;
                            }
                            if (monatsabschluss.Bis.HasValue)
                            {
                                command.Parameters["@BIS"].Value = monatsabschluss.Bis;
                            }
                            else
                            {
                                command.Parameters["@BIS"].Value = DBNull.Value;
                            }
                            // A zero or negative auto pause is stored as NULL rather than 0. A
                            // positive one is stored as whole seconds: 30 minutes becomes 1800,
                            // and 90.7 seconds becomes 90 through the long cast.
                            if (monatsabschluss.AutoPause.HasValue && monatsabschluss.AutoPause.Value > TimeSpan.Zero)
                            {
                                command.Parameters["@AUTO_PAUSE"].Value = (long)monatsabschluss.AutoPause.Value.TotalSeconds;
                            }
                            else
                            {
                                command.Parameters["@AUTO_PAUSE"].Value = DBNull.Value;
                            }
                            command.Parameters["@TYPE_ID"].Value = monatsabschluss.Zeittyp;
                            // Zeittyptext
                            if (!string.IsNullOrEmpty(monatsabschluss.Zeittyptext))
                            {
                                // Empty and null type texts are both stored as NULL, because the
                                // check uses IsNullOrEmpty.
                                command.Parameters["@TYPE_TEXT"].Value = monatsabschluss.Zeittyptext;
                            }
                            else
                            {
                                command.Parameters["@TYPE_TEXT"].Value = DBNull.Value;
                            }
                            // For Hinweis only null becomes NULL. An empty note is stored as an
                            // empty string, unlike the type text and the detail fields, which
                            // check with IsNullOrEmpty.
                            if (monatsabschluss.Hinweis == null)
                            {
                                command.Parameters["@HINWEIS"].Value = DBNull.Value;
                            }
                            else
                            {
                                command.Parameters["@HINWEIS"].Value = monatsabschluss.Hinweis;
                            }
                            // Durations go into int columns as seconds: an 8-hour target becomes
                            // 28800. TotalSeconds is a double and is converted to the int
                            // parameter type when sent.
                            command.Parameters["@SOLL"].Value = monatsabschluss.Tagessoll.TotalSeconds;
                            command.Parameters["@IST"].Value = monatsabschluss.Tagesist.TotalSeconds;

                            command.Parameters["@KEINE_AZ"].Value = monatsabschluss.KeineAZ;
                            command.Parameters["@ANWESENHEIT"].Value = monatsabschluss.Anwesenheit;
                            // AnwesenheitDetail
                            if (!string.IsNullOrEmpty(monatsabschluss.AnwesenheitDetail))
                            {
                                command.Parameters["@ANWESENHEIT_DETAIL"].Value = monatsabschluss.AnwesenheitDetail;
                            }
                            else
                            {
                                command.Parameters["@ANWESENHEIT_DETAIL"].Value = DBNull.Value;
                            }
                            command.Parameters["@ABWESENHEIT"].Value = monatsabschluss.Abwesenheit;
                            // AbwesenheitDetail
                            if (!string.IsNullOrEmpty(monatsabschluss.AbwesenheitDetail))
                            {
                                command.Parameters["@ABWESENHEIT_DETAIL"].Value = monatsabschluss.AbwesenheitDetail;
                            }
                            else
                            {
                                command.Parameters["@ABWESENHEIT_DETAIL"].Value = DBNull.Value;
                            }
                            // feiertagName
                            if (!string.IsNullOrEmpty(monatsabschluss.feiertagName))
                            {
                                command.Parameters["@FEIERTAG_NAME"].Value = monatsabschluss.feiertagName;
                            }
                            else
                            {
                                command.Parameters["@FEIERTAG_NAME"].Value = DBNull.Value;
                            }
                            command.Parameters["@IS_KORREKTUR"].Value = monatsabschluss.IsKorrektur;

                            // The four totals are bigint columns, also filled with seconds;
                            // ReadProTagFromReader turns them back with TimeSpan.FromSeconds.
                            command.Parameters["@TOTAL_ABGEFEIERT"].Value = monatsabschluss.TotalAbgefeiert.TotalSeconds;
                            command.Parameters["@TOTAL_AUSGEZAHLT"].Value = monatsabschluss.TotalAusgezahlt.TotalSeconds;
                            command.Parameters["@TOTAL_GUTSCHRIFT"].Value = monatsabschluss.TotalGutschrift.TotalSeconds;
                            command.Parameters["@TOTAL_REDUZIERUNG"].Value = monatsabschluss.TotalReduzierung.TotalSeconds;

                            try
                            {
                                command.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                // Rolling back before rethrowing makes the whole month one unit:
                                // either every day row is stored or none is.
                                trans.Rollback();
                                AppLogManager.Error(ex);
                                throw new SystemException("FehlerDBSetMonatsabschlussProTag", ex);
                            }
                        }
                        // Commit happens only after every row succeeded.
                        trans.Commit();
                    }
                }
            }
        }

        /// <summary>
        /// Stores the surcharge amounts of a month close in one transaction, with the same pattern
        /// as the day rows. One parameter set is reused per entry, the first failure causes a
        /// rollback and a SystemException, and the commit comes at the end. The error key matches
        /// the one used for day rows, so the log message alone does not tell the two writers apart.
        /// </summary>
        public static void MonatsabschlussZuschlageProTagSpeichern(long metaId, List<ZuschlagProTag> ZuschlagAll)
        {
            using (var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                using (var trans = conn.BeginTransaction())
                {
                    using (var command = new SqlCommand())
                    {
                        command.Connection = conn;
                        command.Transaction = trans;
                        command.CommandTimeout = MyCommandTimeout;

                        command.CommandText = SQL_INSERT_EIN_TAG_ZUSCHLAGE;

                        command.Parameters.Add("@META_ID", SqlDbType.BigInt);
                        command.Parameters.Add("@PERIOD", SqlDbType.Int);
                        command.Parameters.Add("@DATE", SqlDbType.DateTimeOffset);
                        command.Parameters.Add("@COMB", SqlDbType.Int);
                        command.Parameters.Add("@VALUE", SqlDbType.Int);
                        command.Parameters.Add("@IS_TAX_FREE", SqlDbType.Bit);

                        foreach (var zuschlagEntryProTag in ZuschlagAll)
                        {
                            command.Parameters["@META_ID"].Value = metaId;
                            // Period and combination enums are stored as their int values, and
                            // GetZuschageProTag casts them back. Renumbering either enum would
                            // change the meaning of rows already stored.
                            command.Parameters["@PERIOD"].Value = (int)zuschlagEntryProTag.Period;
                            command.Parameters["@DATE"].Value = zuschlagEntryProTag.Date;
                            command.Parameters["@COMB"].Value = (int)zuschlagEntryProTag.Comb;
                            // Value is stored as seconds in an int column: 45 minutes becomes
                            // 2700.
                            command.Parameters["@VALUE"].Value = zuschlagEntryProTag.Value.TotalSeconds;
                            command.Parameters["@IS_TAX_FREE"].Value = zuschlagEntryProTag.IsTaxFree;

                            try
                            {
                                command.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                trans.Rollback();
                                AppLogManager.Error(ex);
                                throw new SystemException("FehlerDBSetMonatsabschlussProTag", ex);
                            }
                        }
                        trans.Commit();
                    }
                }
            }
        }

        /// <summary>
        /// Inserts the meta row of a month close and returns its new identity as int, the id that
        /// links day rows and surcharge rows to it. loggedID is recorded as the closing user. The
        /// single insert runs in its own transaction, committed only after the identity was read.
        /// </summary>
        public static int SetMonatsabschlussMeta(MetaZeitbuchungMonatsabschluss metaZeitbuchungMonatsabschluss, ulong loggedID)
        {
            int neueMetaID;

            using (var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                conn.Open();
                using (var trans = conn.BeginTransaction())
                {
                    using (var command = new SqlCommand())
                    {
                        command.Connection = conn;
                        command.Transaction = trans;
                        command.CommandTimeout = MyCommandTimeout;

                        command.CommandText = SQL_INSERT_TIMEUBERSTUNDEN_META;
                        command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = metaZeitbuchungMonatsabschluss.MitarbeiterID;
                        command.Parameters.Add("@ABSCHLUSS_DATE", SqlDbType.DateTime).Value = metaZeitbuchungMonatsabschluss.AbschlussDatum;
                        command.Parameters.Add("@IS_ABSCHLUSS", SqlDbType.Bit).Value = metaZeitbuchungMonatsabschluss.IsAbschluss;
                        command.Parameters.Add("@LCID", SqlDbType.Int).Value = metaZeitbuchungMonatsabschluss.lcid;
                        command.Parameters.Add("@ABGESCHLOSSEN_VON", SqlDbType.BigInt).Value = loggedID;
                        command.Parameters.Add("@MITARBEITER_NAME", SqlDbType.NVarChar).Value = metaZeitbuchungMonatsabschluss.MitarbeiterName;
                        command.Parameters.Add("@MONAT", SqlDbType.DateTime).Value = metaZeitbuchungMonatsabschluss.Monat;
                        command.Parameters.Add("@PERSONALNUMMER", SqlDbType.NVarChar).Value = metaZeitbuchungMonatsabschluss.Personalnummer;

                        // An empty or null department is stored as NULL. Personalnummer and Firma
                        // are sent as given.
                        if (!string.IsNullOrEmpty(metaZeitbuchungMonatsabschluss.Abteilung))
                        {
                            command.Parameters.Add("@ABTEILUNG", SqlDbType.NVarChar).Value = metaZeitbuchungMonatsabschluss.Abteilung;
                        }
                        else
                        {
                            command.Parameters.Add("@ABTEILUNG", SqlDbType.NVarChar).Value = DBNull.Value;
                        }

                        command.Parameters.Add("@FIRMA", SqlDbType.NVarChar).Value = metaZeitbuchungMonatsabschluss.Firma;
                        // Working times are stored as seconds in bigint columns, and
                        // ReadMetaFromReader turns them back with TimeSpan.FromSeconds. A target
                        // of 160 hours is stored as 576000.
                        command.Parameters.Add("@IST_AZ", SqlDbType.BigInt).Value = metaZeitbuchungMonatsabschluss.IstAZ.TotalSeconds;
                        command.Parameters.Add("@SOLL_AZ", SqlDbType.BigInt).Value = metaZeitbuchungMonatsabschluss.SollAZ.TotalSeconds;
                        command.Parameters.Add("@FEIERTAGE", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.AnzahlFeiertage;
                        command.Parameters.Add("@AUTO_PAUSE_ABZUEGE", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.AutoPauseAbzuege;
                        command.Parameters.Add("@ABW_TAGE", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.AbwesenheitTage;
                        command.Parameters.Add("@PAUSE_ZEIT", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.MonatPauseZeit;

                        // An unset maximum becomes NULL, and ReadMetaFromReader reads it back as a
                        // nullable double, so "no limit" stays distinct from a limit of 0.
                        if (metaZeitbuchungMonatsabschluss.UeberstundenMax != null)
                        {
                            command.Parameters.Add("@UEBERSTUNDEN_MAX", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenMax;
                        }
                        else
                        {
                            command.Parameters.Add("@UEBERSTUNDEN_MAX", SqlDbType.Float).Value = DBNull.Value;
                        }

                        command.Parameters.Add("@UEBERSTUNDEN_AKT", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenAkt;
                        command.Parameters.Add("@UEBERSTUNDEN_IS_VERFALL", SqlDbType.Bit).Value = metaZeitbuchungMonatsabschluss.UeberstundenIsVerfall;
                        command.Parameters.Add("@UEBERSTUNDEN_VERFALL", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenVerfall;
                        command.Parameters.Add("@MINUS_DIFF_ANRECHNEN", SqlDbType.Bit).Value = metaZeitbuchungMonatsabschluss.minusDifferenzAnrechnen;
                        command.Parameters.Add("@UEBERSTUNDEN_IS_GEKAPPT", SqlDbType.Bit).Value = metaZeitbuchungMonatsabschluss.UeberstundenIsGekappt;
                        command.Parameters.Add("@UEBERSTUNDEN_GEKAPPT", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenGekappt;

                        if (metaZeitbuchungMonatsabschluss.UeberstundenktoMax != null)
                        {
                            command.Parameters.Add("@UEBERSTUNDENKTO_MAX", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenktoMax;
                        }
                        else
                        {
                            command.Parameters.Add("@UEBERSTUNDENKTO_MAX", SqlDbType.Float).Value = DBNull.Value;
                        }

                        command.Parameters.Add("@UEBERSTUNDENKTO_IS_GEK", SqlDbType.Bit).Value = metaZeitbuchungMonatsabschluss.UeberstundenktoIsGek;
                        command.Parameters.Add("@UEBERSTUNDENKTO_GEK_REST", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenktoGekRest;
                        command.Parameters.Add("@UEBERSTUNDEN_AUSZ_AZ", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenAuszAZ;
                        command.Parameters.Add("@UEBERSTUNDEN_GUTSCH", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenGutsch;
                        command.Parameters.Add("@UEBERSTUNDEN_REDUZ", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenReduz;
                        command.Parameters.Add("@UEBERSTUNDEN_ABFE_AZ", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenAbfeAZ;
                        command.Parameters.Add("@UAS_ZUSCHLAGE_TAX", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenAusZuschlageTax;
                        command.Parameters.Add("@UAS_ZUSCHLAGE_TAX_FREE", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.UeberstundenAusZuschlageTaxFree;
                        command.Parameters.Add("@ZUSCHLAGE_BEZAHLEN_TAX", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.ZuschlageBezahlenTax;
                        command.Parameters.Add("@ZUSCHLAGE_BEZAHLEN_TAX_FREE", SqlDbType.Float).Value = metaZeitbuchungMonatsabschluss.ZuschlageBezahlenTaxFree;
                        // Leave figures are sent as decimals, which keeps fractions such as 0.5
                        // exact.
                        command.Parameters.Add("@URLAUB_REST_VORJAHR", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubRestVorjahr;
                        command.Parameters.Add("@URLAUB_JAHR", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubJahr;
                        command.Parameters.Add("@URLAUB_SONDER", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubSonder;
                        command.Parameters.Add("@URLAUB_GENEHMIGT_AKT", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubGenehmigtAkt;
                        command.Parameters.Add("@URLAUB_GENEHMIGT_REST", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubGenehmigtRest;
                        command.Parameters.Add("@URLAUB_BEANTRAGT", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubBeantragt;
                        command.Parameters.Add("@URLAUB_GESAMTANSPRUCH", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubGesamtanspruch;
                        command.Parameters.Add("@URLAUB_REST", SqlDbType.Decimal).Value = metaZeitbuchungMonatsabschluss.UrlaubRest;
                        // A blank comment, including one with whitespace only, is stored as NULL.
                        if (string.IsNullOrWhiteSpace(metaZeitbuchungMonatsabschluss.Kommentar))
                        {
                            command.Parameters.Add("@KOMMENTAR", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            command.Parameters.Add("@KOMMENTAR", SqlDbType.NVarChar).Value = metaZeitbuchungMonatsabschluss.Kommentar;
                        }
                        command.Parameters.Add("@IS_ZUSCHLAG_AKTIV", SqlDbType.Bit).Value = metaZeitbuchungMonatsabschluss.IsZuschlagAktiv;

                        try
                        {
                            // SCOPE_IDENTITY returns a numeric value. Convert.ToInt32 narrows it,
                            // so an identity above Int32.MaxValue throws OverflowException, which
                            // leads to the rollback below.
                            neueMetaID = Convert.ToInt32(command.ExecuteScalar());
                            trans.Commit();
                            return neueMetaID;
                        }
                        catch (Exception ex)
                        {
                            trans.Rollback();
                            AppLogManager.Error(ex);
                            throw new SystemException("FehlerDBSetMonatsabschlussMeta", ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// sucht das Record the Monatsabschluss Daten im YEAR/MONTH und für den User
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="berichtsMonat">Monat zu holen</param>
        /// <returns>ein Tupel aus den Metadaten und der Id, sonst (null, -1)</returns>
        public static (MetaZeitbuchungMonatsabschluss, int) GetMonatsabschlussMeta(ulong mitarbeiterId, DateTime berichtsMonat)
        {
            using (var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // The connection is opened outside the try. A failure to connect therefore
                // propagates, while query and read errors return (null, -1).
                conn.Open();
                using (var command = new SqlCommand())
                {
                    command.Connection = conn;
                    command.CommandTimeout = MyCommandTimeout;
                    command.CommandText = SQL_SELECT_TIMEUEBERSTUNDEN_META;
                    command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                    command.Parameters.Add("@YEAR", SqlDbType.Int).Value = berichtsMonat.Year;
                    command.Parameters.Add("@MONTH", SqlDbType.Int).Value = berichtsMonat.Month;

                    try
                    {
                        var reader = command.ExecuteReader();
                        if (reader.Read())
                        {

                            // Only the first row is read. The query's ORDER BY id DESC makes it
                            // the newest meta row of the month, possibly a released one with
                            // IsAbschluss false.
                            return ReadMetaFromReader(reader);
                        }
                        else
                        {
                            // Id -1 together with null marks "no meta row for this month".
                            return (null, -1);
                        }
                    }
                    catch (Exception ex)
                    {
                        AppLogManager.Error(ex);
                        return (null, -1);
                    }
                }
            }
        }

        /// <summary>
        /// Maps one meta row to the domain object and returns it together with the row id. The
        /// seconds columns istAZ and sollAZ become TimeSpans. The two maxima and isZuschlagAktiv
        /// stay nullable. mitarbeiterName goes through ToString, so a NULL there becomes an empty
        /// string rather than null.
        /// </summary>
        private static (MetaZeitbuchungMonatsabschluss, int) ReadMetaFromReader(SqlDataReader reader)
        {
            var MetaZeitbuchungMonatsabschluss = new MetaZeitbuchungMonatsabschluss();
            int Id = reader["id"].ToIntOrDefault();
            MetaZeitbuchungMonatsabschluss.MitarbeiterID = reader["userId"].ToULongOrDefault();
            MetaZeitbuchungMonatsabschluss.AbschlussDatum = reader["abschlussDate"].ToDateTimeOrDefault();
            MetaZeitbuchungMonatsabschluss.IsAbschluss = reader["isAbschluss"].ToBoolOrDefault();
            MetaZeitbuchungMonatsabschluss.lcid = reader["lcid"].ToIntOrDefault();
            MetaZeitbuchungMonatsabschluss.MitarbeiterName = reader["mitarbeiterName"].ToString();
            MetaZeitbuchungMonatsabschluss.Monat = reader["monat"].ToDateTimeOrDefault();
            MetaZeitbuchungMonatsabschluss.Personalnummer = reader["personalnummer"].ToStringOrNull();
            MetaZeitbuchungMonatsabschluss.Abteilung = reader["abteilung"].ToStringOrNull();
            MetaZeitbuchungMonatsabschluss.Firma = reader["firma"].ToStringOrNull();
            // Reverses the seconds written by SetMonatsabschlussMeta: 576000 becomes a TimeSpan of
            // 160 hours.
            MetaZeitbuchungMonatsabschluss.IstAZ = TimeSpan.FromSeconds(reader["istAZ"].ToDoubleOrDefault());
            MetaZeitbuchungMonatsabschluss.SollAZ = TimeSpan.FromSeconds(reader["sollAZ"].ToDoubleOrDefault());
            MetaZeitbuchungMonatsabschluss.AnzahlFeiertage = reader["feiertage"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.AutoPauseAbzuege = reader["autoPauseAbzuege"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.AbwesenheitTage = reader["abwTage"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.MonatPauseZeit = reader["pauseZeit"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenMax = reader["ueberstundenMax"].ToDoubleOrNull();
            MetaZeitbuchungMonatsabschluss.UeberstundenAkt = reader["ueberstundenAkt"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenIsVerfall = reader["ueberstundenIsVerfall"].ToBoolOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenVerfall = reader["ueberstundenVerfall"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.minusDifferenzAnrechnen = reader["minusDiffAnrechnen"].ToBoolOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenIsGekappt = reader["ueberstundenIsGekappt"].ToBoolOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenGekappt = reader["ueberstundenGekappt"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenktoMax = reader["ueberstundenktoMax"].ToDoubleOrNull();
            MetaZeitbuchungMonatsabschluss.UeberstundenktoIsGek = reader["ueberstundenktoIsGek"].ToBoolOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenktoGekRest = reader["ueberstundenktoGekRest"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenAuszAZ = reader["ueberstundenAuszAZ"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenGutsch = reader["ueberstundenGutsch"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenReduz = reader["ueberstundenReduz"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenAbfeAZ = reader["ueberstundenAbfeAZ"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenAusZuschlageTax = reader["ausZuschlageTax"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UeberstundenAusZuschlageTaxFree = reader["ausZuschlageTaxFree"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.ZuschlageBezahlenTax = reader["zuschlageBezahlenTax"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.ZuschlageBezahlenTaxFree = reader["zuschlageBezahlenTaxFree"].ToDoubleOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubRestVorjahr = reader["urlaubRestVorjahr"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubJahr = reader["urlaubJahr"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubSonder = reader["urlaubSonder"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubGenehmigtAkt = reader["urlaubGenehmigtAkt"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubGenehmigtRest = reader["urlaubGenehmigtRest"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubBeantragt = reader["urlaubBeantragt"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubGesamtanspruch = reader["urlaubGesamtanspruch"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.UrlaubRest = reader["urlaubRest"].ToDecimalOrDefault();
            MetaZeitbuchungMonatsabschluss.Kommentar = reader["kommentar"].ToStringOrDefault();
            MetaZeitbuchungMonatsabschluss.IsZuschlagAktiv = reader["isZuschlagAktiv"].ToBoolOrNull();

            return (MetaZeitbuchungMonatsabschluss, Id);
        }

        /// <summary>
        /// sucht alle Tages-Records zu den Monatsabschluss-Metadaten
        /// </summary>
        /// <param name="metaID">Id der Monatsabschluss-Metadaten</param>
        /// <returns>Liste der Tageswerte, im Fehlerfall null</returns>
        public static List<ZeitbuchungMonatsabschluss> GetMonatsabschlussProTag(long metaID)
        {
            // Rows arrive ordered by date, so the list is in day order. An empty list means the
            // meta row has no day rows.
            List<ZeitbuchungMonatsabschluss> listZeitbuchungAll = new List<ZeitbuchungMonatsabschluss>();

            using (var conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // Opening happens outside the try, so connection failures propagate, while query
                // and read failures return null.
                conn.Open();
                using (var command = new SqlCommand())
                {
                    command.Connection = conn;
                    command.CommandTimeout = MyCommandTimeout;
                    command.CommandText = SQL_SELECT_TIMEUEBERSTUNDEN_PRO_TAG;
                    command.Parameters.Add("@META_ID", SqlDbType.Int).Value = metaID;

                    try
                    {
                        using (var reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                listZeitbuchungAll.Add(ReadProTagFromReader(reader));
                            }
                            return listZeitbuchungAll;
                        }
                    }
                    catch (Exception ex)
                    {
                        AppLogManager.Error(ex);
                        return null;
                    }
                }
            }
        }

        /// <summary>
        /// Reverses the writes of SetMonatsabschlussProTag: second columns become TimeSpans, and
        /// start, end and auto pause stay nullable. The meta id is not copied into the result, so
        /// the caller keeps track of which meta row the days belong to.
        /// </summary>
        private static ZeitbuchungMonatsabschluss ReadProTagFromReader(SqlDataReader reader)
        {
            var timeBuchungSingle = new ZeitbuchungMonatsabschluss();
            timeBuchungSingle.KW = reader["kw"].ToIntOrDefault();
            timeBuchungSingle.Tag = reader["date"].ToDateTimeOrDefault();
            timeBuchungSingle.Von = reader["von"].ToDateTimeOffsetOrNullt();
            timeBuchungSingle.Bis = reader["bis"].ToDateTimeOffsetOrNullt();
            timeBuchungSingle.AutoPause = reader["autoPause"].ToTimeSpanOrNull();
            timeBuchungSingle.Zeittyp = reader["typeId"].ToIntOrDefault();
            timeBuchungSingle.Zeittyptext = reader["typeText"].ToStringOrNull();
            timeBuchungSingle.Hinweis = reader["hinweis"].ToStringOrDefault();
            // Target and actual time are stored as seconds: 28800 becomes 8 hours.
            timeBuchungSingle.Tagessoll = TimeSpan.FromSeconds(reader["soll"].ToDoubleOrDefault());
            timeBuchungSingle.Tagesist = TimeSpan.FromSeconds(reader["ist"].ToDoubleOrDefault());
            timeBuchungSingle.KeineAZ = reader["keineAZ"].ToBoolOrDefault();
            timeBuchungSingle.Anwesenheit = reader["anwesenheit"].ToBoolOrDefault();
            timeBuchungSingle.AnwesenheitDetail = reader["anwesenheitDetail"].ToStringOrDefault();
            timeBuchungSingle.Abwesenheit = reader["abwesenheit"].ToBoolOrDefault();
            timeBuchungSingle.AbwesenheitDetail = reader["abwesenheitDetail"].ToStringOrDefault();
            timeBuchungSingle.feiertagName = reader["feiertagName"].ToStringOrNull();
            timeBuchungSingle.IsKorrektur = reader["isKorrektur"].ToBoolOrDefault();
            timeBuchungSingle.TotalAbgefeiert = TimeSpan.FromSeconds(reader["totalAbgefeiert"].ToDoubleOrDefault());
            timeBuchungSingle.TotalAusgezahlt = TimeSpan.FromSeconds(reader["totalAusgezahlt"].ToDoubleOrDefault());
            timeBuchungSingle.TotalGutschrift = TimeSpan.FromSeconds(reader["totalGutschrift"].ToDoubleOrDefault());
            timeBuchungSingle.TotalReduzierung = TimeSpan.FromSeconds(reader["totalReduzierung"].ToDoubleOrDefault());
            return timeBuchungSingle;
        }


        /// <summary>
        /// Rebuilds the surcharge entries of one meta row in date order. The constructor takes
        /// combination first and period second, the reverse of the order the insert binds them.
        /// Failures are rethrown without the SystemException wrapping the other readers use.
        /// </summary>
        public static List<ZuschlagProTag> GetZuschageProTag(long metaID)
        {
            List<ZuschlagProTag> result = new List<ZuschlagProTag>();
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_SELECT_ZUSCHLAGE_PRO_TAG;

                command.Parameters.Add("@META_ID", SqlDbType.Int).Value = metaID;

                connection.Open();

                var reader = command.ExecuteReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        // value was stored as whole seconds; it is read as int and turned back
                        // into a TimeSpan, so 2700 becomes 45 minutes.
                        ZuschlagProTag entry = new ZuschlagProTag(
                          (ZuschlagComb)reader["zuschlagComb"].ToIntOrDefault(),
                          (ZuschlagPeriod)reader["period"].ToIntOrDefault(),
                          reader["date"].ToDateTimeOrDefault(),
                          TimeSpan.FromSeconds(reader["value"].ToIntOrDefault()),
                          reader["isTaxFree"].ToBoolOrDefault()
                          );
                        result.Add(entry);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                connection.Close();
            }
            return result;
        }
        /// <summary>
        /// setzt den Überstundenkontostand
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <param name="stand">zu setzenden TimeSpan des Kontostandes</param>
        public static void SetSchattenArbeitszeitsaldo(long mitarbeiterId, DateTime monat, TimeSpan stand)
        {
            // Only past months are cached. The current month and later ones return without
            // writing, although GetKontostandSchattenArbeitszeit still reads the current month.
            if (monat.Year > DateTime.Now.Year || (monat.Year == DateTime.Now.Year && monat.Month >= DateTime.Now.Month))
            {
                return;
            }

            // 010 lese den letzten Konten aus der Base
            // 020 wenn != 0 dann UPDATE wenn == 0 dann INSERT
            StringHashMap ergebnis = GetKontostandSchattenArbeitszeit(mitarbeiterId, monat);
            // The id comes back as a boxed long. 0 means no shadow row and leads to an insert. Any
            // positive id leads to an update, which also clears needRecalculation.
            var leseWert = (long)ergebnis.Value("id");

            if (leseWert > 0)
            {
                UpdateKontostandSchattenArbeitszeitsaldot(stand, leseWert);
            }
            else
            {
                InsertKontostandSchattenArbeitszeitsaldo(mitarbeiterId, monat, stand);
            }

        }

        /// <summary>
        /// Releases a closed month in both stores. The active standard row covering monat is
        /// deactivated, then every closed meta row of that month has isAbschluss cleared. Each
        /// update uses its own connection, so a failure in the meta step leaves the standard row
        /// already released. The return value is the standard row's id, or 0 when none covered
        /// monat, even if meta rows were released.
        /// </summary>
        public static ulong MonatFreigeben(ulong mitarbeiterId, DateTime monat, string kommentar, ulong loggedUserId)
        {
            ulong result = 0;

            // 010 letzten negativ Datensatz ermitteln
            ulong kontostandId = GetUeberstundenkontoStandDesMitarbeitersZumMonat(mitarbeiterId, monat).Key;
            // 0 is the not-found key of the balance lookup; in that case only the meta rows are
            // released.
            if (kontostandId != 0)
            {
                MonatFreigeben(kontostandId, kommentar);
                result = kontostandId;
            }
            // Meta
            List<ulong> kontostandIds = GetMonatsIdMeta(mitarbeiterId, monat);
            foreach (ulong kontostandIdMeta in kontostandIds)
            {
                // Ids of 0 are skipped; every other closed meta row of the month is released one
                // by one.
                if (kontostandIdMeta != 0)
                {
                    MonatFreigebenMeta(kontostandIdMeta, kommentar, loggedUserId);
                    result = kontostandId;
                }
            }



            return result;
        }

        /// <summary>
        /// Sets aktiv = 0 on one standard row. Afterwards, every aktiv = 1 query in this class no
        /// longer sees it, including the balance lookups and IsMonatAbgeschlossen.
        /// </summary>
        private static void MonatFreigeben(ulong kontostandId, string kommentar)
        {
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_UPDATE_MONAT_FREIGEBEN;

                command.Parameters.Add("@ID", SqlDbType.BigInt).Value = kontostandId;

                // A null comment is stored as an empty string, not NULL.
                if (kommentar == null)
                {
                    kommentar = "";
                }
                command.Parameters.Add("@KOMMENTAR", SqlDbType.NVarChar).Value = kommentar;

                AddTrackingDataUpdate(command);

                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUpdateUeberstundenkontoStand", ex);
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// Clears isAbschluss on one meta row and records the releasing user and the local time of
        /// release. The row and its day and surcharge rows stay in place, and
        /// GetMonatsabschlussMeta still returns it.
        /// </summary>
        private static void MonatFreigebenMeta(ulong kontostandId, string kommentar, ulong loggedUserId)
        {
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_UPDATE_MONAT_FREIGEBEN_META;

                command.Parameters.Add("@ID", SqlDbType.BigInt).Value = kontostandId;
                command.Parameters.Add("@KOMMENTAR", SqlDbType.NVarChar).Value = kommentar ?? "";
                command.Parameters.Add("@FREIGEBEN_USER_ID", SqlDbType.BigInt).Value = loggedUserId;
                command.Parameters.Add("@FREIGEBEN_DATUM", SqlDbType.DateTime).Value = DateTime.Now;

                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUpdateUeberstundenkontoStand", ex);
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// setzt den Überstundenkontostand
        /// </summary>
        /// <param name="kontostandId">Id des Kontostandes</param>
        /// <param name="newStand">zu setzender Kontostand in Stunden</param>
        /// <param name="kommentar">Kommentar</param>
        private static void UpdateUeberstundenkontoStandDesMitarbeitersZumMonat(ulong kontostandId, double newStand, string kommentar)
        {
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_UPDATE_UEBERSTUNDENKONTOSTAND_DES_MITARBEITERS;

                // Hours become ticks: 1.5 hours is 54,000,000,000.
                TimeSpan stand = TimeSpan.FromHours(newStand);
                long t = stand.Ticks;
                command.Parameters.Add("@KONTOSTAND", SqlDbType.BigInt).Value = t;
                command.Parameters.Add("@ID", SqlDbType.BigInt).Value = kontostandId;
                // A null comment is stored as an empty string; the column does not allow NULL.
                command.Parameters.Add("@KOMMENTAR", SqlDbType.NVarChar).Value = kommentar ?? "";
                // Tracking Zwai für Update
                AddTrackingDataUpdate(command);

                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUpdateUeberstundenkontoStand", ex);
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// setzt den Überstundenkontostand
        /// </summary>
        /// <param name="mitarbeiterId">Id des Mitarbeiters</param>
        /// <param name="monat">Jahr und Monat von der Anfrage</param>
        /// <param name="newStand">zu setzender Kontostand in Stunden</param>
        private static ulong InsertUeberstundenkontoStandDesMitarbeitersZumMonat(ulong mitarbeiterId, DateTime monat, double newStand, string kommentar)
        {
            // Inserts a one-month standard row for monat, with aktiv fixed to 1 by the SQL, and
            // returns its identity, or 0 if the identity comes back as DBNull.
            ulong result = 0;

            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_INSERT_UEBERSTUNDENKONTOSTAND_DES_MITARBEITERS;

                command.Parameters.Add("@USER_ID", SqlDbType.Int).Value = mitarbeiterId;
                // The period runs from the first of monat at midnight to the first of the next
                // month. The balance lookups for any point in that month find it through the
                // half-open range.
                DateTime date1 = new DateTime(monat.Year, monat.Month, 1, 0, 0, 0, 0);
                command.Parameters.Add("@VON", SqlDbType.DateTime).Value = date1;
                command.Parameters.Add("@BIS", SqlDbType.DateTime).Value = date1.AddMonths(1);
                TimeSpan stand = TimeSpan.FromHours(newStand);
                long t = stand.Ticks;
                command.Parameters.Add("@KONTOSTAND", SqlDbType.BigInt).Value = t;
                command.Parameters.Add("@KOMMENTAR", SqlDbType.NVarChar).Value = kommentar ?? "";
                // Tracking Zwai für Insert
                AddTrackingDataInsert(command, null);

                connection.Open();
                // The batch ends with SELECT SCOPE_IDENTITY(), so ExecuteScalar returns the new id
                // as a numeric value. Convert.ToInt64 and the ulong cast turn it into this class's
                // id type.
                object u = command.ExecuteScalar();
                if (u != DBNull.Value)
                {
                    var newId = (ulong)Convert.ToInt64(u);
                    result = newId;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbInsertUeberstundenkontoStand", ex);
            }
            finally
            {
                connection.Close();
            }

            return result;
        }
        /// <summary>
        /// lese die Liste alle USER die in Calendar möglich für Antrag erschienen
        /// </summary>
        /// <param name="loadAliases">Aliase mitladen</param>
        /// <param name="appVisible">Sichtbarkeit in der Anwendung</param>
        public static List<AbsenceUser> GetUserListForCalendar(bool loadAliases, int appVisible)
        {
            // Passes straight through to SingletoneUM4.Instance.am with the same arguments; this
            // class adds no database access of its own here.
            return SingletoneUM4.Instance.am.GetUserListForCalendar(loadAliases, appVisible);
        }

        public static CalendarEntryList GetOvertimeEntriesOfUsers(List<AbsenceUser> users, DateTime startDate, DateTime endDate, bool adjustDates = true)
        {
            // Also a plain pass-through to SingletoneUM4.Instance.am; adjustDates is true unless
            // the caller says otherwise.
            return SingletoneUM4.Instance.am.GetOvertimeEntriesOfUsers(users, startDate, endDate, adjustDates);
        }
        /// <summary>
        /// FillItem
        /// </summary>
        /// <param name="reader">reader</param>
        /// <returns>retval</returns>
        private static CalendarEntry FillItem(SqlDataReader reader)
        {
            // Builds a CalendarEntry from one row of the all-column entry queries. It casts
            // directly, so a NULL in the type, change, date, day-time, overtime or custom-flag
            // columns raises InvalidCastException; only comment tolerates NULL through the as
            // cast. The change list holds one change labeled APPROVAL, carrying the changer id and
            // date of the newest qualifying change even when that change was CANCELAPPLICATION.
            var entry = new CalendarEntry();
            var type = new CalendarEntryType();
            type.ID = (int)reader["calendarEntryTypeID"];
            type.CalClass = (string)reader["calendarEntryClassID"];
            type.AbsName = (string)reader["calendarEntryType"];
            entry.Type = type;
            // bigint ids are unboxed as Int64 first and then converted to UInt64; unboxing
            // straight to UInt64 would throw.
            entry.ID = (UInt64)(Int64)reader["calendarEntryID"];
            var changer = new CalendarEntryChange("APPROVAL", "APPROVAL", DateTime.MinValue.Date, null);
            entry.ChangeEntries = new CalendarEntryChangeList();
            changer.ChangerUser = new EvroLor.UserManagement.User();
            changer.ChangerUser.ID = (UInt64)(Int64)reader["changerID"];
            changer.ChangeDate = (System.DateTime)reader["changeDate"];
            entry.ChangeEntries.Add(changer);
            entry.EntryStart = (System.DateTime)reader["entryStart"];
            entry.EntryEnd = (System.DateTime)reader["entryEnd"];
            // The day-time id is passed for both constructor arguments.
            entry.EntryDayTime = new CalendarEntryDayTime((string)reader["calendarEntryDayTimeID"], (string)reader["calendarEntryDayTimeID"]);

            // overTimeMinutes is unboxed as int, so the column must be int; the value goes into
            // OverTime unchanged.
            entry.OverTime = (int)reader["overTimeMinutes"];
            entry.UserID = (UInt64)(Int64)reader["userID"];
            // One user lookup per row through MitarbeiterDB.GetUser.
            entry.User = MitarbeiterDB.GetUser(entry.UserID, false, false, false, false);
            entry.Comment = reader["comment"] as string;

            entry.IstOverTimeCustom = (bool)reader["isOverTimeCustom"];

            return entry;
        }

        /// <summary>
        /// löscht die Shadow-Überstundeneinträge vor dem angegebenen Zeitraum
        /// </summary>
        /// <param name="userId">Id des Mitarbeiters</param>
        /// <param name="zeitraumVon">Beginn des Zeitraums</param>
        public static void LoeschenTimeShadowUeberstundenEintrage(ulong userId, DateTime zeitraumVon)
        {
            // Deletes every shadow row, active or not, whose period starts before zeitraumVon. The
            // row starting exactly at zeitraumVon remains.
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_DELETE_SHADOW_UEBERSTUNDENEINTRAG;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId;
                command.Parameters.Add("@ZEITRAUM_VON", SqlDbType.DateTime).Value = zeitraumVon;

                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbLoeschenTimeShadowUeberstundenEintrage", ex);
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// Flags every active shadow row that starts on or after startDate as needing
        /// recalculation. A row whose period contains a mid-month startDate starts earlier and is
        /// not flagged; passing the first of the month includes it. SetSchattenArbeitszeitsaldo
        /// clears the flag again through the shadow update.
        /// </summary>
        public static void SetNeedRecalculation(ulong userId,DateTime startDate)
        {
            var command = new SqlCommand();
            command.CommandTimeout = MyCommandTimeout;
            SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                command.Connection = connection;
                command.CommandText = SQL_UPDATE_NEED_CALCULATION;

                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId;
                command.Parameters.Add("@ZEITPUNKT", SqlDbType.DateTime).Value = startDate;
                AddTrackingDataUpdate(command);

                connection.Open();
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw new SystemException("FehlerDbUpdateUeberstundenkontoStand", ex);
            }
            finally
            {
                connection.Close();
            }
        }

    }
}
