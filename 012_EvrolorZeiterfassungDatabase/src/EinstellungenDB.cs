/*
 * Reads and writes time-tracking settings in SQL Server for a context, which is a KontextTyp plus
 * a numeric ID (global, department, employee or short breaks). Plain settings are name/value text
 * rows in TimeSetting. The typed save methods turn each property into text and pass it to
 * EinstellungSpeichern. That method looks up what is valid at today's midnight and then updates or
 * inserts. Break-deduction and automatic-worktime definitions live in their own tables: their save
 * methods load the active rows, split the incoming items by id into delete, update and insert, and
 * apply all three in one transaction. Each database call opens its own connection and logs errors
 * before rethrowing them as SystemException.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Database.Common;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.SqlClient;
using System.Globalization;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;

namespace Evrolor.Zeiterfassung.Database
 {
  /// <summary>
  /// All members are static and share the inherited MyCommandTimeout and tracking helpers from
  /// BaseDB, so callers use the class without creating an instance.
  /// </summary>
  public class EinstellungenDB : BaseDB
  {
    #region SQLs

    protected internal const string SQL_SELECT_EINSTELLUNGEN_FUER_KONTEXT =
        "SELECT kontextTypID, kontextID, setting, value, gueltigVon FROM TimeSetting WHERE kontextID = @KONTEXT_ID AND kontextTypID = @KONTEXT_TYP_ID AND gueltigVon <= @GUELTIG_AM ORDER BY gueltigVon DESC ";

    /// <summary>
    /// Stores the setting as text in value, with gueltigVon marking from when the row applies; the
    /// four tracking columns are filled from parameters supplied by the base helper.
    /// </summary>
    protected internal const string SQL_SELECT_INSERT_EINSTELLUNG_FUER_KONTEXT =
      "INSERT INTO TimeSetting (kontextTypID, kontextID, setting, value, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm, gueltigVon) VALUES (@KONTEXT_TYP_ID, @KONTEXT_ID, @SETTING, @VALUE, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM, @GUELTIG_VON)";

    /// <summary>
    /// The WHERE clause has no gueltigVon condition, so it rewrites value on every row with this
    /// context and setting name, whatever date those rows are valid from.
    /// </summary>
    protected internal const string SQL_SELECT_UPDATE_EINSTELLUNG_FUER_KONTEXT =
      "UPDATE TimeSetting SET value = @VALUE, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE kontextTypID = @KONTEXT_TYP_ID AND kontextID = @KONTEXT_ID AND setting = @SETTING";

    /// <summary>
    /// Lists one group's break-deduction rows for a context, oldest validity first and without
    /// soft-deleted rows; this is the set the save method compares the incoming list against.
    /// </summary>
    protected internal const string SQL_SELECT_ALL_PAUSENABZUEGE =
      "SELECT * FROM TimeSettingAutoPausen WHERE deleted = 0 AND gruppe = @GRUPPE_ID AND kontextTypID = @KONTEXTTYP_ID AND kontextID = @KONTEXT_ID ORDER BY gueltigVon ASC";

    /// <summary>
    /// Soft delete: the row stays in the table with deleted = 1, and every select in this class
    /// filters such rows out.
    /// </summary>
    protected internal const string SQL_PAUSENABZUG_DEF_LOESCHEN =
      "UPDATE TimeSettingAutoPausen SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID";

    protected internal const string SQL_PAUSENABZUG_DEF_AENDERN =
      "UPDATE TimeSettingAutoPausen SET azVon = @VON, azBis = @BIS, pausendauer = @PAUSENDAUER, gueltigVon = @GUELTIG_VON, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID";

    /// <summary>
    /// New rows always start with deleted = 0, so they show up in the selects at once.
    /// </summary>
    protected internal const string SQL_PAUSENABZUG_DEF_INSERT =
      "INSERT INTO TimeSettingAutoPausen (kontextTypID, kontextID, gruppe, azVon, azBis, pausendauer, gueltigVon, deleted, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@KONTEXT_TYP_ID, @KONTEXT_ID, @GRUPPE, @VON, @BIS, @PAUSENDAUER, @GUELTIG_VON, 0, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";

    protected internal const string SQL_SELECT_PAUSENABZUG =
      "SELECT * FROM TimeSettingAutoPausen WHERE deleted = 0 AND gruppe = @GRUPPE_ID AND kontextTypID = @KONTEXTTYP_ID AND kontextID = @KONTEXT_ID AND gueltigVon <= @GUELTIG_AM ORDER BY azVon ASC";

    /// <summary>
    /// Same shape as the break query, with active rows only in ascending gueltigVon order;
    /// GetVonAutomatArbeitszeit relies on this ascending order before it reverses it.
    /// </summary>
    protected internal const string SQL_SELECT_ALL_EINSTELLUNG_AUTOWORK =
      "SELECT * FROM TimeSettingAutoWorktime WHERE deleted = 0 AND kontextTypID = @KONTEXTTYP_ID AND kontextID = @KONTEXT_ID ORDER BY gueltigVon ASC";

    protected internal const string SQL_AUTOWORK_DEF_LOESCHEN =
      "UPDATE TimeSettingAutoWorktime SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID";

    protected internal const string SQL_AUTOWORK_DEF_AENDERN =
      "UPDATE TimeSettingAutoWorktime SET von = @VON, gueltigVon = @GUELTIG_VON, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE id = @ID";

    protected internal const string SQL_AUTOWORK_DEF_INSERT =
      "INSERT INTO TimeSettingAutoWorktime (kontextTypID, kontextID, von, gueltigVon, deleted, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@KONTEXT_TYP_ID, @KONTEXT_ID, @VON, @GUELTIG_VON, 0, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";
    
    /// <summary>
    /// Like SQL_SELECT_PAUSENABZUG but without the gueltigVon filter, so definitions of every
    /// validity date come back, sorted by azVon instead of by date.
    /// </summary>
    protected internal const string SQL_SELECT_PAUSENABZUG_2 =
      "SELECT * FROM TimeSettingAutoPausen WHERE deleted = 0 AND gruppe = @GRUPPE_ID AND kontextTypID = @KONTEXTTYP_ID AND kontextID = @KONTEXT_ID  ORDER BY azVon ASC";

    #endregion SQLs

    #region Einstellungen-Speichern

    //-------------------------------------------------------------------------

    public static bool GlobaleEinstellungenSpeichern(GlobaleEinstellungen einstellungen)
    {
      // Global settings are stored under ID 0 with the Global type; GetEinstellungenFuerKontext
      // also maps department ID 0 onto this same context.
      ulong kontextId = 0UL;
      KontextTyp kontextTyp = KontextTyp.Global;

      // With both switches false, the shared save writes the general and overtime blocks in full
      // and records False for both parent markers, because the global level has nothing above it.
      einstellungen.SwitchAlgemeinEinstellungen = false;
      einstellungen.SwitchUberstundenEinstellungen = false;

      GemeinsamenEinstellungenSpeichern(kontextId, kontextTyp, einstellungen);

      EinstellungSpeichern(kontextId, kontextTyp, "ZeiterfassungAktiv", einstellungen.ZeiterfassungAktiv.ToString());

      if(einstellungen.ZeiterfassungAktivSeit != null)
      {
        // The time is shifted forward by its own offset before the "u" format converts it to UTC,
        // so the stored text carries the original clock time. Example: 08:00 +02:00 becomes 10:00
        // +02:00, which "u" writes as 08:00:00Z.
        DateTimeOffset gueltigXX = einstellungen.ZeiterfassungAktivSeit.Value;
        var gueltigAmNormalX = gueltigXX.AddHours(einstellungen.ZeiterfassungAktivSeit.Value.Offset.TotalHours);

        EinstellungSpeichern(kontextId, kontextTyp, "ZeiterfassungAktivSeit", gueltigAmNormalX.ToString("u"));
      }
      else
      {
        // A missing date is stored as an empty string rather than removing the row, so the name
        // stays present and later saves take the update path.
        EinstellungSpeichern(kontextId, kontextTyp, "ZeiterfassungAktivSeit", "");
      }

      if(einstellungen.MaximallohnGeringfBeschaeftigung != null)
      {
        EinstellungSpeichern(kontextId, kontextTyp, "MaximallohnGeringfBesch", einstellungen.MaximallohnGeringfBeschaeftigung.Value.ToString());
      }
      else
      {
        EinstellungSpeichern(kontextId, kontextTyp, "MaximallohnGeringfBesch", "");
      }

      if(einstellungen.Mindestlohn != null)
      {
        EinstellungSpeichern(kontextId, kontextTyp, "Mindestlohn", einstellungen.Mindestlohn.Value.ToString());
      }
      else
      {
        EinstellungSpeichern(kontextId, kontextTyp, "Mindestlohn", "");
      }

      EinstellungSpeichern(kontextId, kontextTyp, "AktTagImSaldoBeruecksichtigen", einstellungen.AktTagImSaldoBeruecksichtigen.ToString());

      EinstellungSpeichern(kontextId, kontextTyp, "GleichTageImSaldoBeruecksichtigen", einstellungen.GleichTageImSaldoBeruecksichtigen.ToString());

      EinstellungSpeichern(kontextId, kontextTyp, "ZuschlagAktiv", einstellungen.ZuschlagIsAktiv.ToString());
      EinstellungSpeichern(kontextId, kontextTyp, "ZuschlagAutoUmwandlung", einstellungen.ZuschlagAutoUmwandlung.ToString());
      EinstellungSpeichern(kontextId, kontextTyp, "ZuschlagMitRuestzeit", einstellungen.ZuschlagMitRuestzeit.ToString());
      EinstellungSpeichern(kontextId, kontextTyp, "ZuschlagMitVormonatssaldo", einstellungen.ZuschlagMitVormonatssaldo.ToString());

      // Only written when set; a null leaves any existing NettozeitAktiviert row unchanged.
      if (einstellungen.IstNettoZeitGlobalAktiviert != null)
          EinstellungSpeichern(kontextId, kontextTyp, "NettozeitAktiviert", einstellungen.IstNettoZeitGlobalAktiviert.Value.ToString());
      // An unset maximum is stored as "0", not as an empty string like the other optional values.
      if (einstellungen.MaxArtbeitZeit != null)
          EinstellungSpeichern(kontextId, kontextTyp, "MaxArbeitsZeit", einstellungen.MaxArtbeitZeit.Value.ToString());
      else
          EinstellungSpeichern(kontextId, kontextTyp, "MaxArbeitsZeit", 0.ToString());

      // The property WorkTimeCalcSynchronization is stored under the key TimesCalcSynchronization,
      // so that key is the one to read back.
      EinstellungSpeichern(kontextId, kontextTyp, "SQLTimeSynchronization", einstellungen.SQLTimeSynchronization.ToString());
      EinstellungSpeichern(kontextId, kontextTyp, "TimesCalcSynchronization", einstellungen.WorkTimeCalcSynchronization.ToString());
      return true;
    }

    /// <summary>
    /// The department ID is cast to ulong for the context key. The shared block runs first and
    /// honours the department's two switches. After it, the per-weekday net-time start and end
    /// values for Monday to Sunday, the start and end texts and the pause parent marker are written
    /// without conditions, each with its own EinstellungSpeichern call.
    /// </summary>
    public static bool AbteilungEinstellungenSpeichern(AbteilungEinstellungen einstellungen, Abteilung abteilung)
    {
      GemeinsamenEinstellungenSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, einstellungen);

      //Abteilung-Spezifische Einstarllungen
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitVon_MO", einstellungen.NettoZeitVon_MO.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitBis_MO", einstellungen.NettoZeitBis_MO.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitVon_DI", einstellungen.NettoZeitVon_DI.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitBis_DI", einstellungen.NettoZeitBis_DI.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitVon_MI", einstellungen.NettoZeitVon_MI.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitBis_MI", einstellungen.NettoZeitBis_MI.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitVon_DO", einstellungen.NettoZeitVon_DO.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitBis_DO", einstellungen.NettoZeitBis_DO.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitVon_FR", einstellungen.NettoZeitVon_FR.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitBis_FR", einstellungen.NettoZeitBis_FR.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitVon_SA", einstellungen.NettoZeitVon_SA.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitBis_SA", einstellungen.NettoZeitBis_SA.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitVon_SO", einstellungen.NettoZeitVon_SO.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "NettozeitBis_SO", einstellungen.NettoZeitBis_SO.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "AnfangsZeitText", einstellungen.AnfangsZeitText.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "EndeZeitText", einstellungen.EndeZeitText.ToString());
      EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "PauseSettingsParent", einstellungen.PauseSettingsParent.ToString());
      return true;
    }

    /// <summary>
    /// The shared block comes first, then the employee flags, each stored as its ToString text.
    /// Every call does its own select followed by an insert or update on a separate connection, so
    /// one save is many round trips with no transaction around them.
    /// </summary>
    public static bool MitarbeiterEinstellungenSpeichern(MitarbeiterEinstellungen einstellungen, Mitarbeiter ma)
    {
      GemeinsamenEinstellungenSpeichern(ma.ID, KontextTyp.Mitarbeiter, einstellungen);

      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "Jugendlicher", einstellungen.Jugendlicher.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "Mutter", einstellungen.Mutter.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "Sozialversicherungspflicht", einstellungen.Sozialversicherungspflicht.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "Mindestlohnpflicht", einstellungen.Mindestlohnpflicht.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "Kleinstarbeitnehmer", einstellungen.Kleinstarbeitnehmer.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "NettozeitAktiv", einstellungen.NettoZeitAktiv.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "PauseSettingsParent", einstellungen.PauseSettingsParent.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "KeineZeitBuchungen", einstellungen.KeineZeitBuchungen.ToString());
      EinstellungSpeichern(ma.ID, KontextTyp.Mitarbeiter, "KernArbeitsZeitMailSenden", einstellungen.KernArbeitszeit_MailSenden.ToString());
      return true;
    }

    //-------------------------------------------------------------------------

    public static bool MitarbeiterEinstellungLetzteNachtpruefungSpeichern(UInt64 MitarbeiterId, DateTimeOffset Zeitpunkt)
    {
      // Stores the check time in "u" format, that is converted to UTC with a trailing Z;
      // GetMitarbeiterEinstellungLetzteNachtpruefung parses this text back.
      return EinstellungSpeichern(MitarbeiterId, KontextTyp.Mitarbeiter, "LetzteNachtpruefung", Zeitpunkt.ToString("u"));
    }

    public static bool MitarbeiterEinstellungLetzteTagpruefungSpeichern(UInt64 MitarbeiterId, DateTimeOffset Zeitpunkt)
    {
      // Same "u" format as the night check, with the invariant culture given explicitly;
      // GetMitarbeiterEinstellungLetzteTagpruefung reads it with ParseExact on "u".
      return EinstellungSpeichern(MitarbeiterId, KontextTyp.Mitarbeiter, "LetzteTagpruefung", Zeitpunkt.ToString("u", CultureInfo.InvariantCulture));
    }

    #endregion Einstellungen-Speichern

    //-------------------------------------------------------------------------

    public static DateTimeOffset GetMitarbeiterEinstellungLetzteNachtpruefung(UInt64 MitarbeiterId)
    {
      // MinValue is returned when no check has been stored for this employee yet.
      var retVal = DateTimeOffset.MinValue;
      // Reads the settings valid now, so a value written today is found, since new rows are valid
      // from midnight.
      var settings = GetEinstellungenFuerKontext(MitarbeiterId, KontextTyp.Mitarbeiter, DateTimeOffset.Now);

      if(settings.ContainsKey("LetzteNachtpruefung"))
      {
        // Parse reads the Z suffix of the "u" text as UTC; an empty value here makes Parse throw a
        // FormatException.
        retVal = DateTimeOffset.Parse((string)settings.Value("LetzteNachtpruefung"));
      }

      return retVal;
    }

    //-------------------------------------------------------------------------

    public static DateTimeOffset GetMitarbeiterEinstellungLetzteTagpruefung(UInt64 MitarbeiterId)
    {
      var retVal = DateTimeOffset.MinValue;
      var settings = GetEinstellungenFuerKontext(MitarbeiterId, KontextTyp.Mitarbeiter, DateTimeOffset.Now);

      if(settings.ContainsKey("LetzteTagpruefung"))
      {
        retVal = DateTimeOffset.ParseExact((string)settings.Value("LetzteTagpruefung"), "u", CultureInfo.InvariantCulture);
        // The parsed clock fields are re-stamped with the machine's local offset: new
        // DateTimeOffset on a DateTime with unspecified kind takes the local zone. They are then
        // moved forward by that offset. Example: a stored 08:00:00Z on a +02:00 machine becomes
        // 08:00 +02:00, then 10:00 +02:00.
        var originalDate = new DateTimeOffset(retVal.DateTime);
        retVal = new DateTimeOffset(retVal.Year, retVal.Month, retVal.Day, retVal.Hour, retVal.Minute, retVal.Second, originalDate.Offset);
        retVal = retVal.AddHours(originalDate.Offset.TotalHours);
      }

      return retVal;
    }

    #region private functions

    /// <summary>
    /// Writes the settings that all context levels share. The general block (activation, start
    /// date, setup time, two core-time windows) is skipped when SwitchAlgemeinEinstellungen is
    /// true. The overtime block is skipped when SwitchUberstundenEinstellungen is true. Rows
    /// skipped this way keep their stored values, while the pause calculation method and both
    /// switch markers are written every time.
    /// </summary>
    private static void GemeinsamenEinstellungenSpeichern(UInt64 kontextId, KontextTyp kontextTyp, AbstractEinstellungen einstellungen)
    {
      if(einstellungen.SwitchAlgemeinEinstellungen == false)
      {
        EinstellungSpeichern(kontextId, kontextTyp, "ZeiterfassungAktiv", einstellungen.ZeiterfassungAktiv.ToString());

        if(einstellungen.ZeiterfassungAktivSeit != null)
        {
          // Takes only the clock time and labels it as UTC, so "u" writes the same clock time with
          // a Z. Example: 08:00 +02:00 becomes 08:00 +00:00 and is stored as 08:00:00Z.
          DateTimeOffset gueltigXX = new DateTimeOffset(einstellungen.ZeiterfassungAktivSeit.Value.DateTime, TimeSpan.Zero);
          EinstellungSpeichern(kontextId, kontextTyp, "ZeiterfassungAktivSeit", gueltigXX.ToString("u"));
        }
        else
        {
          EinstellungSpeichern(kontextId, kontextTyp, "ZeiterfassungAktivSeit", "");
        }

        EinstellungSpeichern(kontextId, kontextTyp, "Ruestzeit", einstellungen.Ruestzeit.ToString());

        // Each core-time bound is written on its own and an unset bound becomes an empty string,
        // so one end of a window can be cleared without the other.
        if(einstellungen.Kernarbeitszeit1Von != null)
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit1Start", einstellungen.Kernarbeitszeit1Von.Value.ToString());
        }
        else
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit1Start", "");
        }

        if(einstellungen.Kernarbeitszeit1Bis != null)
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit1Ende", einstellungen.Kernarbeitszeit1Bis.Value.ToString());
        }
        else
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit1Ende", "");
        }

        if(einstellungen.Kernarbeitszeit2Von != null)
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit2Start", einstellungen.Kernarbeitszeit2Von.Value.ToString());
        }
        else
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit2Start", "");
        }

        if(einstellungen.Kernarbeitszeit2Bis != null)
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit2Ende", einstellungen.Kernarbeitszeit2Bis.Value.ToString());
        }
        else
        {
          EinstellungSpeichern(kontextId, kontextTyp, "Kernarbeitszeit2Ende", "");
        }
      }

      if(einstellungen.SwitchUberstundenEinstellungen == false)
      {
        if(einstellungen.UeberstundenkontoMax != null)
        {
          // Rounded to two decimals before storing, for example 7.256 becomes 7.26. ToString uses
          // no explicit culture, so the decimal separator follows the current culture.
          var valueUeberstundenkontoMax = Math.Round(einstellungen.UeberstundenkontoMax.Value, 2);
          EinstellungSpeichern(kontextId, kontextTyp, "UeberstundenKontoMax", valueUeberstundenkontoMax.ToString());
        }
        else
        {
          EinstellungSpeichern(kontextId, kontextTyp, "UeberstundenKontoMax", "");
        }

        if(einstellungen.UeberstundenMonatMax != null)
        {
          // The nullable is cast to double for Math.Round; this branch only runs when it holds a
          // value, so the cast cannot fail.
          var valueMax= Math.Round((double)einstellungen.UeberstundenMonatMax, 2);
          EinstellungSpeichern(kontextId, kontextTyp, "UeberstundenMax", valueMax.ToString());
        }
        else
        {
          EinstellungSpeichern(kontextId, kontextTyp, "UeberstundenMax", "");
        }

        // Not nullable, so it is written on every pass through the overtime block, rounded to two
        // decimals.
        var valueUeberstunden = Math.Round(einstellungen.UeberstundenVerfall, 2);
        EinstellungSpeichern(kontextId, kontextTyp, "UeberstundenVerfall", valueUeberstunden.ToString());
        EinstellungSpeichern(kontextId, kontextTyp, "MinusstundenVerrechnen", einstellungen.MinusstundenVerrechnen.ToString());
      }

      // Written outside both switch blocks, so the method choice is stored at the context's own
      // level even when the other blocks come from the parent.
      if(einstellungen.BerechnungsverfAutomPausenabzug != null)
      {
        EinstellungSpeichern(kontextId, kontextTyp, "BerechnungsverfAutomPausenabzug", einstellungen.BerechnungsverfAutomPausenabzug.Value.ToString());
      }
      else
      {
        EinstellungSpeichern(kontextId, kontextTyp, "BerechnungsverfAutomPausenabzug", "");
      }


      // Merker, von wo man die Einstellung bezogen hat (direkt im Kontext oder von übergeordnetem Kontext)
      EinstellungSpeichern(kontextId, kontextTyp, "UebergeordnetAlgemein", einstellungen.SwitchAlgemeinEinstellungen.ToString());
      // Stored as "True" or "False"; True marks that the matching block above was not written in
      // this save.
      EinstellungSpeichern(kontextId, kontextTyp, "UebergeordnetUberstunden", einstellungen.SwitchUberstundenEinstellungen.ToString());
    }

    /// <summary>
    /// Upserts one setting for a context. It asks GetEinstellungenFuerKontext for all settings
    /// valid at today's local midnight. If the name is among them, every matching row gets the new
    /// value; otherwise a new row valid from that midnight is inserted. Because an inserted row is
    /// valid from midnight, a second save on the same day finds it and updates it instead of adding
    /// another row. It returns true, and failures surface as SystemException from the helpers.
    /// </summary>
    public static bool EinstellungSpeichern(UInt64 kontextId, KontextTyp kontextTyp, string einstellung, string value)
    {
      DateTimeOffset gueltigAm = DateTimeOffset.Now;
      // Subtracting the time of day keeps the date and offset but sets the clock to 00:00.
      // Example: 14:30 +01:00 becomes 00:00 +01:00 of the same day.
      DateTimeOffset gueltigAmNormal = gueltigAm.Add(gueltigAm.TimeOfDay.Negate());

      StringHashMap einstellungen = GetEinstellungenFuerKontext(kontextId, kontextTyp, gueltigAmNormal);

      if(einstellungen.ContainsKey(einstellung))
      {
        UpdateEinstellung(kontextId, kontextTyp, einstellung, value);
      }
      else
      {
        InsertEinstellung(kontextId, kontextTyp, einstellung, value, gueltigAmNormal);
      }

      return true;
    }

    /// <summary>
    /// Adds one TimeSetting row on its own connection, which is closed in finally whether the
    /// insert succeeds or not. Any error is logged and rethrown as SystemException with key
    /// FehlerDbEinstellungenSet and the original as inner exception.
    /// </summary>
    private static void InsertEinstellung(UInt64 kontextId, KontextTyp kontextTyp, string einstellung, string value, DateTimeOffset gueltigAm)
    {
      var command = new SqlCommand();
      command.CommandTimeout = MyCommandTimeout;

      var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

      try
      {
        command.Connection = connection;
        command.CommandText = SQL_SELECT_INSERT_EINSTELLUNG_FUER_KONTEXT;

        command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.Int).Value = kontextId;
        command.Parameters.Add("@KONTEXT_TYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;
        command.Parameters.Add("@SETTING", System.Data.SqlDbType.NVarChar).Value = einstellung;
        command.Parameters.Add("@VALUE", System.Data.SqlDbType.NVarChar).Value = value;
        command.Parameters.Add("@GUELTIG_VON", System.Data.SqlDbType.DateTimeOffset).Value = gueltigAm;
        // The statement's creation and change user/time parameters are not added in this method;
        // they are set only through this base helper call.
        AddTrackingDataInsert(command, null);

        connection.Open();
        command.ExecuteNonQuery();
      }
      catch(Exception ex)
      {
        AppLogManager.Error(ex);
        throw new SystemException("FehlerDbEinstellungenSet", ex);
      }
      finally
      {
        connection.Close();
      }
    }

    /// <summary>
    /// Changes value and the change-tracking columns for every row that matches the context and
    /// name; creation columns and gueltigVon stay as they were. Errors are handled as in
    /// InsertEinstellung, with key FehlerDbEinstellungenUpdate.
    /// </summary>
    private static void UpdateEinstellung(UInt64 kontextId, KontextTyp kontextTyp, string einstellung, string value)
    {
      var command = new SqlCommand();
      command.CommandTimeout = MyCommandTimeout;

      var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

      try
      {
        command.Connection = connection;
        command.CommandText = SQL_SELECT_UPDATE_EINSTELLUNG_FUER_KONTEXT;

        command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.Int).Value = kontextId;
        command.Parameters.Add("@KONTEXT_TYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;
        command.Parameters.Add("@SETTING", System.Data.SqlDbType.NVarChar).Value = einstellung;
        command.Parameters.Add("@VALUE", System.Data.SqlDbType.NVarChar).Value = value;
        AddTrackingDataUpdate(command);

        connection.Open();
        command.ExecuteNonQuery();
      }
      catch(Exception ex)
      {
        AppLogManager.Error(ex);
        throw new SystemException("FehlerDbEinstellungenUpdate", ex);
      }
      finally
      {
        connection.Close();
      }
    }

    /// <summary>
    /// Loads the name/value map of a context valid at gueltigAm. Values are kept as raw objects
    /// from the value column, so callers cast them, for example to string. An empty map is returned
    /// when nothing matches, and database errors are logged and rethrown as SystemException.
    /// </summary>
    public static StringHashMap GetEinstellungenFuerKontext(UInt64 kontextId, KontextTyp kontextTyp, DateTimeOffset gueltigAm)
    {
      // Forcierter Umweg: Zeiterfassung deaktiviert (per KontextType.Abteilung + ID=0 ...) => wirksam wird aber nur ein ktTypeGlobal (mit ID=0)
      if (kontextId == 0 && kontextTyp == KontextTyp.Abteilung)
      {
        // Department ID 0 stands for the global level here, so such lookups read the Global rows
        // instead.
        kontextTyp = KontextTyp.Global;
      }

      StringHashMap retVal = new StringHashMap();

      var command = new SqlCommand();
      command.CommandTimeout = MyCommandTimeout;

      var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

      try
      {
        command.Connection = connection;
        command.CommandText = SQL_SELECT_EINSTELLUNGEN_FUER_KONTEXT;

        command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.BigInt).Value = kontextId;
        command.Parameters.Add("@KONTEXT_TYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;
        command.Parameters.Add("@GUELTIG_AM", System.Data.SqlDbType.DateTimeOffset).Value = gueltigAm;

        connection.Open();
        var reader = command.ExecuteReader();

        // Rows arrive newest gueltigVon first, so for a repeated setting name the first one read
        // is the most recent valid row.
        if(reader.HasRows)
        {
          while(reader.Read())
          {
            // The setting name is cast straight to string; settingValue is DBNull.Value when the
            // value column is NULL.
            string settingName = (string)reader["setting"];
            object settingValue = reader["value"];

            if(IsRelevant(settingName))
            {
              retVal.Add(settingName, settingValue);
            }
          }
        }
      }
      catch(Exception ex)
      {
        AppLogManager.Error(ex);
        throw new SystemException("FehlerDbEinstellungenGet", ex);
      }
      finally
      {
        connection.Close();
      }

      return retVal;
    }
    #endregion

    /// <summary>
    /// Loads one group's break definitions for a context without any validity-date filter, sorted
    /// by azVon. Unlike ErmittleEinstellungAutoPausenabzuege, it fills in missing bounds: a null
    /// azVon becomes 0 hours and a null azBis 24 hours. Each returned definition therefore has a
    /// closed hour range.
    /// </summary>
    public static List<PausenabzugDefinition> GetDefsAlternativen(KontextTyp kontextTyp, UInt64 kontextId, PausenabzugArt art)
    {
      var retVal = new List<PausenabzugDefinition>();

      var command = new SqlCommand();
      command.CommandTimeout = MyCommandTimeout;

      var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

      try
      {
        command.Connection = connection;
        command.CommandText = SQL_SELECT_PAUSENABZUG_2;

        command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.BigInt).Value = kontextId;
        command.Parameters.Add("@KONTEXTTYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;
        command.Parameters.Add("@GRUPPE_ID", System.Data.SqlDbType.Int).Value = (int)art;

        connection.Open();
        var reader = command.ExecuteReader();

        if(reader.HasRows)
        {
          PausenabzugDefinition newPaD = null;
          while(reader.Read())
          {
            newPaD = new PausenabzugDefinition();
            newPaD.id = (Int64)reader["id"];

            object objAzVon = reader["azVon"];
            if(objAzVon != DBNull.Value)
            {
              // The columns hold TimeSpan ticks (100 ns each), and TotalHours turns them into
              // hours. Example: 27,000,000,000 ticks is 45 minutes, so azVon = 0.75.
              var tickAzVon = (Int64)objAzVon;
              var tsAzVon = new TimeSpan(tickAzVon);
              newPaD.azVon = tsAzVon.TotalHours;
            }
            else
            {
              newPaD.azVon = 0;
            }

            object objAzBis = reader["azBis"];
            if(objAzBis != DBNull.Value)
            {
              var tickAzBis = (Int64)objAzBis;
              var tsAzBis = new TimeSpan(tickAzBis);
              newPaD.azBis = tsAzBis.TotalHours;
            }
            else
            {
              newPaD.azBis = 24;
            }

            // Unlike the bounds, pausendauer has no DBNull branch; a NULL there ends in the cast
            // exception, which the catch below wraps as SystemException.
            Int64 tickPausendauer = (Int64)reader["pausendauer"];
            TimeSpan tsPausendauer = new TimeSpan(tickPausendauer);
            newPaD.pausenabzug = tsPausendauer.TotalHours;

            DateTime gueltigVon = (DateTime)reader["gueltigVon"];
            newPaD.gueltigVon = gueltigVon;

            retVal.Add(newPaD);
          }
        }
      }
      catch(Exception ex)
      {
        AppLogManager.Error(ex);
        throw new SystemException("FehlerDbEinstellungenPausenabzugGet", ex);
      }
      finally
      {
        connection.Close();
      }

      return retVal;
    }

    /// <summary>
    /// Finds the automatic work start time of an employee for a day, taken from the definition with
    /// the latest gueltigVon not after tag. It returns null when no definition is valid by then.
    /// Only rows stored at employee level are read.
    /// </summary>
    public static TimeSpan? GetVonAutomatArbeitszeit(DateTime tag, UInt64 mitarbeiterId)
    {
      TimeSpan? erg = null;

      var arbeitszeiten = ErmittleEinstellungAutoArbeitszeiten(mitarbeiterId, KontextTyp.Mitarbeiter);

      // Sortierung umkehren
      for(int i = 0; i < arbeitszeiten.Count; i++)
      {
        // Moving the last item to position i for each i reverses the ascending list. Example: [A,
        // B, C] becomes [C, A, B] at i = 0, [C, B, A] at i = 1, and stays so at i = 2.
        arbeitszeiten.Move(arbeitszeiten.Count - 1, i);
      }

      foreach(var zeit in arbeitszeiten)
      {
        // With the list now newest first, the first definition valid on or before tag is the
        // latest valid one. Example: with definitions valid from day 1 and day 10 and tag = day 5,
        // day 10 is skipped and day 1's von is returned.
        if(tag.Ticks >= zeit.gueltigVon.Ticks)
        {
          erg = zeit.von;
          break;
        }
      }

      return erg;
    }

    #region Einstellungen-Hilfsfunktionen

    private static bool IsRelevant(string settingName)
    {
      return true;
    }

    //-------------------------------------------------------------------------

    #endregion

    private static List<PausenabzugDefinition> ErmittleEinstellungAutoPausenabzuege(UInt64 kontextId, KontextTyp kontextTyp, PausenabzugArt gruppe)
    {
      // Loads the active definitions of one break group for a context, ascending by gueltigVon,
      // with no validity-date filter. Null bounds stay null here, unlike in GetDefsAlternativen.
      // The save method uses this list as the current set of active rows for its comparison.
      var retVal = new List<PausenabzugDefinition>();

      var command = new SqlCommand();
      command.CommandTimeout = MyCommandTimeout;

      var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

      try
      {
        command.Connection = connection;
        command.CommandText = SQL_SELECT_ALL_PAUSENABZUEGE;

        command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.BigInt).Value = kontextId;
        command.Parameters.Add("@KONTEXTTYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;
        command.Parameters.Add("@GRUPPE_ID", System.Data.SqlDbType.Int).Value = (int)gruppe;

        connection.Open();
        var reader = command.ExecuteReader();

        if(reader.HasRows)
        {
          PausenabzugDefinition newPaD = null;
          while(reader.Read())
          {
            newPaD = new PausenabzugDefinition();
            newPaD.id = (Int64)reader["id"];

            object objAzVon = reader["azVon"];
            if(objAzVon != DBNull.Value)
            {
              var tickAzVon = (Int64)objAzVon;
              var tsAzVon = new TimeSpan(tickAzVon);
              newPaD.azVon = tsAzVon.TotalHours;
            }
            else
            {
              // Null means no lower bound, and the save path writes such a bound back as DBNull.
              newPaD.azVon = null;
            }

            object objAzBis = reader["azBis"];
            if(objAzBis != DBNull.Value)
            {
              var tickAzBis = (Int64)objAzBis;
              var tsAzBis = new TimeSpan(tickAzBis);
              newPaD.azBis = tsAzBis.TotalHours;
            }
            else
            {
              newPaD.azBis = null;
            }

            Int64 tickPausendauer = (Int64)reader["pausendauer"];
            TimeSpan tsPausendauer = new TimeSpan(tickPausendauer);
            newPaD.pausenabzug = tsPausendauer.TotalHours;

            DateTime gueltigVon = (DateTime)reader["gueltigVon"];
            newPaD.gueltigVon = gueltigVon;

            retVal.Add(newPaD);
          }
        }
      }
      catch(Exception ex)
      {
        AppLogManager.Error(ex);
        throw new SystemException("FehlerDbEinstellungenPausenabzugGet", ex);
      }
      finally
      {
        connection.Close();
      }

      return retVal;
    }

    /// <summary>
    /// Wrapper that fixes the group to STANDARD for the given context; the one below fixes
    /// JUGENDLICHEN.
    /// </summary>
    public static List<PausenabzugDefinition> ErmittleEinstellungAutoPausenabzuegeStandard(UInt64 kontextId, KontextTyp kontextTyp)
    {
      return ErmittleEinstellungAutoPausenabzuege(kontextId, kontextTyp, PausenabzugArt.STANDARD);
    }

    public static List<PausenabzugDefinition> ErmittleEinstellungAutoPausenabzuegeJugendlichen(UInt64 kontextId, KontextTyp kontextTyp)
    {
      return ErmittleEinstellungAutoPausenabzuege(kontextId, kontextTyp, PausenabzugArt.JUGENDLICHEN);
    }

    /// <summary>
    /// Short breaks use the fixed context (ID 0, KurzPausen) and the STANDARD group;
    /// EinstellungKurzPausenSpeichern writes under the same key.
    /// </summary>
    public static List<PausenabzugDefinition> ErmittleEinstellungKurzPausen()
    {
      return ErmittleEinstellungAutoPausenabzuege(0, KontextTyp.KurzPausen, PausenabzugArt.STANDARD);
    }

    /// <summary>
    /// Makes the stored definitions of one group match the given list by id. The pause definition
    /// cache is first replaced with an empty list. Incoming items whose id matches an active row
    /// are updated and the rest are inserted; active rows whose id is absent from the list are
    /// soft-deleted. It returns true after commit, while any failure rolls back and throws, so
    /// false never reaches a caller.
    /// </summary>
    private static bool EinstellungAutoPausenabzuegeSpeichern
                 (List<PausenabzugDefinition> paDefinitionen, UInt64 kontextId, KontextTyp kontextTyp, PausenabzugArt gruppe)
    {
      var retVal = false;

      DBCache.Instance.PauseDefinitioCache = new List<KeyValuePair<UInt64, List<PausenabzugDefinition>>>();

      //-----------------------------------------------------------------------

      List<PausenabzugDefinition> bestehend = ErmittleEinstellungAutoPausenabzuege(kontextId, kontextTyp, gruppe);
      List<PausenabzugDefinition> toInsert = new List<PausenabzugDefinition>();
      List<PausenabzugDefinition> toUpdate = new List<PausenabzugDefinition>();
      List<PausenabzugDefinition> toDelete = new List<PausenabzugDefinition>();

      // Any incoming id that is not among the active rows counts as new, including ids of
      // soft-deleted rows, which are inserted as fresh rows rather than revived.
      foreach(PausenabzugDefinition pad in paDefinitionen)
      {
        bool isNew = true;
        foreach(var pad1 in bestehend)
        {
          if(pad.id == pad1.id)
          {
            toUpdate.Add(pad);
            isNew = false;
            break;
          }
        }
        if(isNew)
        {
          toInsert.Add(pad);
        }
      }

      // Second pass: active rows not named in the incoming list are collected for deletion, so an
      // empty incoming list soft-deletes the whole group.
      foreach(var pad1 in bestehend)
      {
        bool isDelete = true;
        foreach(PausenabzugDefinition pad in paDefinitionen)
        {          
          if(pad.id == pad1.id)
          {
            isDelete = false;
            break;
          }
        }
        if(isDelete)
        {
          toDelete.Add(pad1);
        }
      }

      using(var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
      {
        connection.Open();

        // All deletes, updates and inserts share this transaction, so either the full set of
        // changes is committed or none of it is.
        var transaction = connection.BeginTransaction("X");

        try
        {
          // One command is reused for every statement, and Parameters.Clear before each one
          // removes the previous statement's values.
          var command = new SqlCommand();
          command.CommandTimeout = MyCommandTimeout;
          command.Connection = connection;
          command.Transaction = transaction;

          //Sätze löschen
          foreach(var pad in toDelete)
          {
            command.CommandText = SQL_PAUSENABZUG_DEF_LOESCHEN;
            command.Parameters.Clear();
            command.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = pad.id;
            AddTrackingDataUpdate(command);
            command.ExecuteNonQuery();
          }

          // Sätze aktualisieren
          foreach(var pad in toUpdate)
          {
            command.CommandText = SQL_PAUSENABZUG_DEF_AENDERN;
            command.Parameters.Clear();
            command.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = pad.id;

            //AzVon
            if(pad.azVon != null)
            {
              // Hours are turned back into ticks for the BIGINT column, and a null bound is stored
              // as NULL.
              var tsAzVon = TimeSpanUtil.FromDoubleHours(pad.azVon.Value);
              command.Parameters.Add("@VON", System.Data.SqlDbType.BigInt).Value = tsAzVon.Ticks;
            }
            else
            {
              command.Parameters.Add("@VON", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
            }

            //AzBIs
            if(pad.azBis != null)
            {
              var tsAzBis = TimeSpanUtil.FromDoubleHours(pad.azBis.Value);
              command.Parameters.Add("@BIS", System.Data.SqlDbType.BigInt).Value = tsAzBis.Ticks;
            }
            else
            {
              command.Parameters.Add("@BIS", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
            }

            //Pausenabzug
            var tsPadzug = TimeSpanUtil.FromDoubleHours(pad.pausenabzug);
            command.Parameters.Add("@PAUSENDAUER", System.Data.SqlDbType.BigInt).Value = tsPadzug.Ticks;

            // Updates keep gueltigVon with its time of day as given, while inserts below truncate
            // it to midnight.
            command.Parameters.Add("@GUELTIG_VON", System.Data.SqlDbType.DateTime).Value = pad.gueltigVon;
            AddTrackingDataUpdate(command);

            command.ExecuteNonQuery();
          }

          // Sätze einfügen
          var counter = 0;
          foreach(var pad in toInsert)
          {
            command.CommandText = SQL_PAUSENABZUG_DEF_INSERT;
            command.Parameters.Clear();

            command.Parameters.Add("@KONTEXT_TYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;
            command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.BigInt).Value = kontextId;
            command.Parameters.Add("@GRUPPE", System.Data.SqlDbType.BigInt).Value = (int)gruppe;

            //AzVon
            if(pad.azVon != null)
            {
              var tsAzVon = TimeSpanUtil.FromDoubleHours(pad.azVon.Value);
              command.Parameters.Add("@VON", System.Data.SqlDbType.BigInt).Value = tsAzVon.Ticks;
            }
            else
            {
              command.Parameters.Add("@VON", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
            }

            //AzBIs
            if(pad.azBis != null)
            {
              var tsAzBis = TimeSpanUtil.FromDoubleHours(pad.azBis.Value);
              command.Parameters.Add("@BIS", System.Data.SqlDbType.BigInt).Value = tsAzBis.Ticks;
            }
            else
            {
              command.Parameters.Add("@BIS", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
            }

            //Pausenabzug
            var tsPadzug = TimeSpanUtil.FromDoubleHours(pad.pausenabzug);
            command.Parameters.Add("@PAUSENDAUER", System.Data.SqlDbType.BigInt).Value = tsPadzug.Ticks;

            DateTime gueltigVon = pad.gueltigVon;
            // Truncates to midnight, for example 14:30 becomes 00:00 of the same day, so the
            // definition is valid from the start of that day.
            var gueltigVonNormal = gueltigVon.Add(gueltigVon.TimeOfDay.Negate());
            command.Parameters.Add("@GUELTIG_VON", System.Data.SqlDbType.DateTime).Value = gueltigVonNormal;
            AddTrackingDataInsert(command, null);

            command.ExecuteNonQuery();

            counter++;
          }

          transaction.Commit();
          retVal = true;
        }
        catch(Exception ex)
        {
          AppLogManager.Error(ex);
          try
          {
            // Failures of the rollback itself are swallowed, so the original exception is the one
            // rethrown.
            AppLogManager.Error(ex, "Rollback aller Änderungen der Pausenabzug-Definitionen ...");
            transaction.Rollback();
          }
          catch { }

          AppLogManager.Error(ex);
          throw new SystemException("FehlerDbSpeichernAutoPausenabzugDefinitionen", ex);
        }
        finally
        {
          connection.Close();
        }
      }

      return retVal;
    }

    public static bool EinstellungAutoPausenabzuegeStandardSpeichern
                 (List<PausenabzugDefinition> paDefinitionen, UInt64 kontextId, KontextTyp kontextTyp)
    {
      return EinstellungAutoPausenabzuegeSpeichern(paDefinitionen, kontextId, kontextTyp, PausenabzugArt.STANDARD);
    }

    public static bool EinstellungAutoPausenabzuegeJugendlicheSpeichern
             (List<PausenabzugDefinition> paDefinitionen, UInt64 kontextId, KontextTyp kontextTyp)
    {
      return EinstellungAutoPausenabzuegeSpeichern(paDefinitionen, kontextId, kontextTyp, PausenabzugArt.JUGENDLICHEN);
    }

    public static bool EinstellungKurzPausenSpeichern(List<PausenabzugDefinition> paDefinitionen)
    {
      return EinstellungAutoPausenabzuegeSpeichern(paDefinitionen, 0, KontextTyp.KurzPausen, PausenabzugArt.STANDARD);
    }
    //-------------------------------------------------------------------------

    public static ObservableCollection<AutoWorktimeDefinition> ErmittleEinstellungAutoArbeitszeiten(UInt64 kontextId, KontextTyp kontextTyp)
    {
      // Loads the active automatic-worktime definitions of a context, ascending by gueltigVon.
      // Rows with a NULL von are skipped, so they are neither returned nor seen by the save
      // method's comparison. An ObservableCollection is returned, and GetVonAutomatArbeitszeit
      // uses its Move to reverse the order.
      var retVal = new ObservableCollection<AutoWorktimeDefinition>();

      var command = new SqlCommand();
      command.CommandTimeout = MyCommandTimeout;

      var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString);

      try
      {
        command.Connection = connection;
        command.CommandText = SQL_SELECT_ALL_EINSTELLUNG_AUTOWORK;

        command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.BigInt).Value = kontextId;
        command.Parameters.Add("@KONTEXTTYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;

        connection.Open();
        var reader = command.ExecuteReader();

        if(reader.HasRows)
        {
          AutoWorktimeDefinition newPaD = null;
          while(reader.Read())
          {
            var von = reader["von"];

            if(von != DBNull.Value)
            {
              newPaD = new AutoWorktimeDefinition();
              newPaD.id = (Int64)reader["id"];
              // von is read as a SQL time value and cast straight to TimeSpan, matching the Time
              // parameter type used when saving.
              newPaD.von = (TimeSpan)von;

              DateTime gueltigVon = (DateTime)reader["gueltigVon"];
              newPaD.gueltigVon = gueltigVon;

              retVal.Add(newPaD);
            }
          }
        }
      }
      catch(Exception ex)
      {
        AppLogManager.Error(ex);
        throw new SystemException("FehlerDbEinstellungenAutoArbeitszeitGet", ex);
      }
      finally
      {
        connection.Close();
      }

      return retVal;
    }

    /// <summary>
    /// Uses the same compare-and-transaction steps as the break definitions: matching ids are
    /// updated, the rest inserted, and active rows missing from the list soft-deleted. No cache is
    /// reset here. It returns true after commit, and failures roll back and throw SystemException
    /// with key FehlerDbSpeichernAutoArbeitszeitDefinitionen.
    /// </summary>
    public static bool EinstellungAutoArbeitszeitenSpeichern
             (List<AutoWorktimeDefinition> awDefinitionen, UInt64 kontextId, KontextTyp kontextTyp)
    {
      var retVal = false;

      //-----------------------------------------------------------------------

      var bestehend = ErmittleEinstellungAutoArbeitszeiten(kontextId, kontextTyp);
      List<AutoWorktimeDefinition> toInsert = new List<AutoWorktimeDefinition>();
      List<AutoWorktimeDefinition> toUpdate = new List<AutoWorktimeDefinition>();
      List<AutoWorktimeDefinition> toDelete = new List<AutoWorktimeDefinition>();

      foreach(var awd in awDefinitionen)
      {
        bool isNew = true;
        foreach(var pad1 in bestehend)
        {
          if(awd.id == pad1.id)
          {
            toUpdate.Add(awd);
            isNew = false;
            break;
          }
        }
        if(isNew)
        {
          toInsert.Add(awd);
        }
      }

      foreach(var pad1 in bestehend)
      {
        bool isDelete = true;
        foreach(AutoWorktimeDefinition pad in awDefinitionen)
        {
          if(pad.id == pad1.id)
          {
            isDelete = false;
            break;
          }
        }
        if(isDelete)
        {
          toDelete.Add(pad1);
        }
      }

      using(var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
      {
        connection.Open();

        var transaction = connection.BeginTransaction("X");

        try
        {
          var command = new SqlCommand();
          command.CommandTimeout = MyCommandTimeout;
          command.Connection = connection;
          command.Transaction = transaction;

          //Sätze löschen
          foreach(var awd in toDelete)
          {
            command.CommandText = SQL_AUTOWORK_DEF_LOESCHEN;
            command.Parameters.Clear();
            command.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = awd.id;
            AddTrackingDataUpdate(command);
            command.ExecuteNonQuery();
          }

          // Sätze aktualisieren
          foreach(var awd in toUpdate)
          {
            command.CommandText = SQL_AUTOWORK_DEF_AENDERN;
            command.Parameters.Clear();
            command.Parameters.Add("@ID", System.Data.SqlDbType.BigInt).Value = awd.id;
            // Updates store gueltigVon unchanged, while inserts below truncate it to midnight.
            command.Parameters.Add("@VON", System.Data.SqlDbType.Time).Value = awd.von;
            command.Parameters.Add("@GUELTIG_VON", System.Data.SqlDbType.DateTime).Value = awd.gueltigVon;
            AddTrackingDataUpdate(command);

            command.ExecuteNonQuery();
          }

          // Sätze einfügen
          var counter = 0;
          foreach(var awd in toInsert)
          {
            command.CommandText = SQL_AUTOWORK_DEF_INSERT;
            command.Parameters.Clear();

            command.Parameters.Add("@KONTEXT_TYP_ID", System.Data.SqlDbType.Int).Value = kontextTyp.id;
            command.Parameters.Add("@KONTEXT_ID", System.Data.SqlDbType.BigInt).Value = kontextId;
            command.Parameters.Add("@VON", System.Data.SqlDbType.Time).Value = awd.von;

            DateTime gueltigVon = awd.gueltigVon;
            // Example: 14:30 becomes 00:00 of the same day, so GetVonAutomatArbeitszeit picks this
            // definition for any time on that day.
            var gueltigVonNormal = gueltigVon.Add(gueltigVon.TimeOfDay.Negate());
            command.Parameters.Add("@GUELTIG_VON", System.Data.SqlDbType.DateTime).Value = gueltigVonNormal;
            AddTrackingDataInsert(command, null);

            command.ExecuteNonQuery();

            counter++;
          }

          transaction.Commit();
          retVal = true;
        }
        catch(Exception ex)
        {
          AppLogManager.Error(ex);
          try
          {
            AppLogManager.Info("Rollback aller Änderungen der Auto-Arbeitszeit-Definitionen ...");
            transaction.Rollback();
          }
          catch(Exception ex2)
          {
            // A failed rollback is written only to the console; the original exception is then
            // logged and rethrown below.
            Console.WriteLine("Rollback Exception Type: {0}", ex2.GetType());
            Console.WriteLine("  Message: {0}", ex2.Message);
          }

          AppLogManager.Error(ex);
          throw new SystemException("FehlerDbSpeichernAutoArbeitszeitDefinitionen", ex);
        }
        finally
        {
          connection.Close();
        }
      }

      return retVal;
    }
  }
}
