using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using EvroLor.Utils;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Data.Import;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Logic.Service;
using DateTimeUtil = Evrolor.Common.DateTimeUtil;
using User = Evrolor.Zeiterfassung.Data.User;

namespace Evrolor.Zeiterfassung.Logic
{
    /// <summary>
    /// The members the desktop client, the sync service and UMLib call in a form the other parts
    /// of the facade do not have. Most hand on to the existing member of the other form.
    /// </summary>
    public abstract partial class AbstractBusinessFacade
    {
        #region Sync-Service

        /// <summary>
        /// Books the stamp files of the import folder; see ImportService for the file format.
        /// </summary>
        public ImportSyncInfo ImportBySync(string importDir)
        {
            return new ImportService().ImportBySync(importDir);
        }

        /// <summary>
        /// The checks cover every visible user, whoever is logged in: the session does not change
        /// what is checked (the sync service passes none).
        /// </summary>
        public void CheckIssuesAndCreateMessages(LoginInfo session, DateTimeOffset tag)
        {
            CheckIssuesAndCreateMessages(tag);
        }

        public void CheckIssuesAndCreateMessagesShortTerm(LoginInfo session, DateTimeOffset zeitpunkt)
        {
            CheckIssuesAndCreateMessagesShortTerm(zeitpunkt);
        }

        private const string SQL_UPDATE_AKTION_QUELLE =
@"UPDATE TimeTableActions SET sourceApplication = @APP WHERE timestampID = @VON_ID OR timestampID = @BIS_ID";

        /// <summary>
        /// The actions of the two stamps booked record appInfo as the application they came from.
        /// ipData changes nothing stored: the actions' numeric source IP is always written as 0.
        /// </summary>
        public AutoWorktimeStatus InsertAutomaticWorktime4User(DateTime tag, long userId, string appInfo, long ipData, string AutoZeitbuchungKommentar = null)
        {
            AutoWorktimeStatus status = InsertAutomaticWorktime4User(tag, userId, AutoZeitbuchungKommentar);
            if (status.Zeitbuchung != null && !String.IsNullOrEmpty(appInfo))
            {
                using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
                using (var command = new SqlCommand(SQL_UPDATE_AKTION_QUELLE, connection))
                {
                    command.Parameters.Add("@APP", SqlDbType.NVarChar, 255).Value = appInfo;
                    command.Parameters.Add("@VON_ID", SqlDbType.BigInt).Value = (long)status.Zeitbuchung.vonId;
                    command.Parameters.Add("@BIS_ID", SqlDbType.BigInt).Value = (long)status.Zeitbuchung.bisId;
                    connection.Open();
                    command.ExecuteNonQuery();
                }
            }
            return status;
        }

        #endregion

        #region Einstellungen

        /// <summary>
        /// The settings of a time-recording user (Data.User.ID), as for the employee with that ID.
        /// </summary>
        public MitarbeiterEinstellungen ErmittleMitarbeiterEinstellungen(long userId)
        {
            return ErmittleMitarbeiterEinstellungen((ulong)userId);
        }

        /// <summary>
        /// The settings of a time-recording user's org unit (Data.OrganisationalUnit.ID).
        /// </summary>
        public AbteilungEinstellungen ErmittleAbteilungsEinstellungen(int orgUnitId)
        {
            return ErmittleAbteilungsEinstellungen((ulong)orgUnitId);
        }

        #endregion

        #region Zeitstempel

        /// <summary>
        /// Checked against the first day the stamp's user has not closed yet. The matching stamps
        /// are searched in the ascending list; the descending one holds the same stamps and adds
        /// nothing.
        /// </summary>
        public IEnumerable<TimeTableIssue> VerifyTimeStamp(TimeTableEntry timestamp, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod_Desc, List<ZeiterfassungZeitstempel> ZeitstempelsInPeriod_Asc)
        {
            bool isMehrArbeitFehler = false;
            DateTimeOffset ersterOffenerTag = FindeErstenNichtAbgeschlossenenMonatStandardkonto((ulong)timestamp.UserID);
            return VerifyTimeStamp(timestamp, ersterOffenerTag, ref isMehrArbeitFehler, ZeitstempelsInPeriod_Asc);
        }

        #endregion

        #region Monatsabschluss

        public DateTimeOffset FindeErstenNichtAbgeschlossenenMonatStandardkonto(ulong mitarbeiterId)
        {
            return new DateTimeOffset(GetErsteNichtAbgeschlossenenMonat(mitarbeiterId));
        }

        /// <summary>
        /// The first day after the last closed period of the special account, or null when that
        /// account has no closed period.
        /// </summary>
        public DateTimeOffset? FindeErstenNichtAbgeschlossenenMonatSonderkonto(ulong mitarbeiterId)
        {
            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            using (var command = new SqlCommand(UeberstundenDB.SQL_SELECT_ERSTEN_NICHT_ABGESCHLOSSENEN_MONAT_SONDERKONTO, connection))
            {
                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = (long)mitarbeiterId;
                connection.Open();
                using (var reader = command.ExecuteReader())
                {
                    // zeitraumBis is the exclusive end of the closed period, so it is the first day
                    // of the month still open.
                    if (reader.Read())
                    {
                        return new DateTimeOffset((DateTime)reader["zeitraumBis"]);
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// The balance of the standard account stored for the month, in hours.
        /// </summary>
        public double? GetKontostandUeberstundenStandardkonto(ulong mitarbeiterId, DateTime monat)
        {
            return (double)GetKontostandUeberstundenStandardkonto((long)mitarbeiterId, monat);
        }

        public DateTime? GetAbschlussdatumUeberstundenStandardkonto(ulong mitarbeiterId, DateTime monat)
        {
            return GetAbschlussdatumUeberstundenStandardkonto((long)mitarbeiterId, monat);
        }

        public DateTimeOffset? GetLetztenAbgeschlossenenMonat(ulong mitarbeiterId)
        {
            return GetLetztenAbgeschlossenenMonat(GetMitarbeiter(mitarbeiterId));
        }

        public bool IsMonatAbgeschlossen(UeberstundenStandDesMitarbeiters stand)
        {
            return IsMonatAbgeschlossen(stand.MitarbeiterId, stand.Monat);
        }

        /// <summary>
        /// Releases each month of the list, with its comment when mitKommentar is set and without
        /// one otherwise.
        /// </summary>
        public void MonatsfreigabeSpeichern(List<UeberstundenStandDesMitarbeiters> staende, bool mitKommentar)
        {
            foreach (UeberstundenStandDesMitarbeiters stand in staende)
            {
                MonatsfreigabeSpeichern(stand.MitarbeiterId, stand.Monat, mitKommentar ? stand.Kommentar : null);
            }
        }

        private const string SQL_SELECT_MONATSSTAND_KOMMENTAR =
@"SELECT TOP 1 kommentar 
FROM TimeUeberstundenMeta 
WHERE userId = @USER_ID 
AND monat = @MONAT 
AND isAbschluss = @IS_ABSCHLUSS 
ORDER BY id DESC";

        /// <summary>
        /// The comment of the month: for a closed month the one given when closing it, for an open
        /// month the one given when it was last released; null when there is none.
        /// </summary>
        public string GetMonatsstandKommentar(ulong mitarbeiterId, DateTime monat, bool abgeschlossen)
        {
            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            using (var command = new SqlCommand(SQL_SELECT_MONATSSTAND_KOMMENTAR, connection))
            {
                command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = (long)mitarbeiterId;
                command.Parameters.Add("@MONAT", SqlDbType.DateTime).Value = DateTimeUtil.GetFirstDayOfMonth(monat);
                command.Parameters.Add("@IS_ABSCHLUSS", SqlDbType.Bit).Value = abgeschlossen;
                connection.Open();
                object kommentar = command.ExecuteScalar();
                return kommentar == null || kommentar == DBNull.Value ? null : (string)kommentar;
            }
        }

        /// <summary>
        /// The month's figures as the closing dialog reads them, keyed by the MonatsberichtConst
        /// names. schichtensoll receives the planned time of each day.
        /// </summary>
        public StringHashMap GetData4Monatsbericht(AuswertungMonatsberichtParameter parameter, bool isZuschlagNeed, ref Dictionary<DateTime, TimeSpan> schichtensoll)
        {
            Mitarbeiter mitarbeiter = parameter.mitarbeiter ?? GetMitarbeiter(parameter.mitarbeiterId);
            MonatsAllWerte werte = GetData4Monatsbericht(mitarbeiter, parameter.Monat, isZuschlagNeed);
            foreach (AuswertungMonatsberichtTagDto tag in werte.Tage ?? new List<AuswertungMonatsberichtTagDto>())
            {
                schichtensoll[tag.tagesdatum.Date] = tag.SollTagesarbeitszeit;
            }

            StringHashMap results = new StringHashMap();
            results.Add(MonatsberichtConst.BerechneteGearbeiteteZeit.ToString(), werte.Arbeitszeit);
            results.Add(MonatsberichtConst.SollArbeitszeit.ToString(), werte.SollArbeitszeit);
            results.Add(MonatsberichtConst.MonatssaldoTimespan.ToString(), werte.DiffArbeitszeit);
            // The closing dialog hands this flag on as minusDifferenzAnrechnen.
            results.Add(MonatsberichtConst.MonatAbschliessbar.ToString(), werte.MinusDiffAnrechnen);
            results.Add(MonatsberichtConst.StandardkontoVorjahr.ToString(), TimeSpan.FromHours(werte.UeberstundenUebertrag));
            results.Add(MonatsberichtConst.EinstellungMonatVerfallStunden.ToString(), werte.UeberstundenVerfall);
            results.Add(MonatsberichtConst.EinstellungMonatKappungStunden.ToString(), werte.UeberstundenMax);
            results.Add(MonatsberichtConst.EinstellungMaxUeberstundenStunden.ToString(), werte.UeberstundenkontoMax);
            results.Add(MonatsberichtConst.ZuschlagSummen.ToString(), werte.ZuschlagWerte);
            results.Add(nameof(MonatsAllWerte), werte);
            return results;
        }

        /// <summary>
        /// The overtime taken out in the month, from the figures of GetData4Monatsbericht; without
        /// them the month is worked out here.
        /// </summary>
        public UeberstundenEntnommen GetEntnommeneUeberstunden(Mitarbeiter mitarbeiter, DateTime monat, StringHashMap results)
        {
            MonatsAllWerte werte = results?.Value(nameof(MonatsAllWerte)) as MonatsAllWerte ?? GetData4Monatsbericht(mitarbeiter, monat, false);
            return new UeberstundenEntnommen
            {
                GenommenArbeitszeit = TimeSpan.FromHours(werte.UeberstundenGenommen),
                AusbezahltArbeitszeit = TimeSpan.FromHours(werte.UeberstundenAusbezahlt),
                UberstundenGutSchrift = TimeSpan.FromHours(werte.UberstundenGutSchrift),
                UberstundenReduzierung = TimeSpan.FromHours(werte.UeberstundenReduzierung),
            };
        }

        /// <summary>
        /// Without stored expiry data the month is calculated, and nothing is written back.
        /// </summary>
        public UeberstundenMonatswerte BerechneUeberstundenAktuell(double ueUebertrag, double diffAzSoll, double ueVerfall, double? ueMax, bool minusDifferenzAnrechnen, double? ueKontoMax, UeberstundenEntnommen entnommeneUeberstunden)
        {
            return BerechneUeberstundenAktuell(ueUebertrag, diffAzSoll, ueVerfall, ueMax, minusDifferenzAnrechnen, ueKontoMax, entnommeneUeberstunden, null);
        }

        #endregion

        #region Auswertungen

        /// <summary>
        /// The month's figures for the evaluation window, with its days.
        /// </summary>
        public UeberstundenMonatswerte GetUeberstundenMonatswerte(AuswertungMonatsberichtParameter parameter, bool isZuschlagNeed)
        {
            MonatsAllWerte werte = GetUeberstundenMonatswerte(parameter.mitarbeiter ?? GetMitarbeiter(parameter.mitarbeiterId), parameter.Monat, isZuschlagNeed);
            return new UeberstundenMonatswerte
            {
                MonatSollIstDiff = werte.DiffArbeitszeit.TotalHours,
                EinstellungMonatVerfall = werte.UeberstundenVerfall,
                EinstellungMonatKappung = werte.UeberstundenMax ?? 0,
                IstVerfallen = werte.IstVerfallen,
                Verfallen = werte.Verfallen,
                IstGekappt = werte.IstGekappt,
                Gekappt = werte.Gekappt,
                UeEntnommenArbeitszeit = werte.UeEntnommenArbeitszeit,
                UeAusgezahltArbeitszeit = werte.UeberstundenAusbezahlt,
                UeGenommenArbeitszeit = werte.UeberstundenGenommen,
                UberstundenGutSchrift = werte.UberstundenGutSchrift,
                UberstundenReduzierung = werte.UeberstundenReduzierung,
                NachEntnahme = werte.NachEntnahme,
                StandardkontoVormonat = werte.UeberstundenUebertrag,
                StandardkontoAktuell = werte.StandardkontoAktuell,
                IstVerfall_KontoMax = werte.IstVerfall_KontoMax,
                Verfall_KontoMax = werte.Verfall_KontoMax,
                MonatsberichtTage = werte.Tage ?? new List<AuswertungMonatsberichtTagDto>(),
                Arbeitszeit = werte.Arbeitszeit,
                SollArbeitszeit = werte.SollArbeitszeit,
                zuschlagWerte = werte.ZuschlagWerte,
            };
        }

        /// <summary>
        /// The balance carried into the month; vormonate receives it under the previous month.
        /// </summary>
        public TimeSpan GetUebertragFuerMonat(User mitarbeiter, DateTime monat, ref Dictionary<DateTime, TimeSpan> vormonate)
        {
            MonatsAllWerte werte = GetData4Monatsbericht(GetMitarbeiter((ulong)mitarbeiter.ID), monat, false);
            TimeSpan uebertrag = TimeSpan.FromHours(werte.UeberstundenUebertrag);
            vormonate[DateTimeUtil.GetFirstDayOfMonth(monat.AddMonths(-1))] = uebertrag;
            return uebertrag;
        }

        /// <summary>
        /// The report in the language of Locale (the culture of the running program, LCID 0,
        /// without one), in hours and minutes.
        /// </summary>
        public StringHashMap GetMonatsberichtPdfPfad(AuswertungMonatsberichtParameter parameter, bool isZuschlagNeed)
        {
            int lcid = string.IsNullOrWhiteSpace(parameter.Locale) ? 0 : CultureInfo.GetCultureInfo(parameter.Locale).LCID;
            return GetMonatsberichtPdfPfad(parameter.mitarbeiter ?? GetMitarbeiter(parameter.mitarbeiterId), parameter.Monat, lcid, isZuschlagNeed, false);
        }

        #endregion
    }
}
