/*
 * Settings for three context kinds (Global, Abteilung, Mitarbeiter) are stored as key/value
 * strings, and this code turns them into typed settings objects and back. ErmittleEinstellungen
 * takes a hard-coded default per key from GetStandardEinstellung and overrides it with the stored
 * value from GetEinstellungenFuerKontext. Unless called for administration, it then merges values
 * from parent contexts and from the cached global settings. The save methods write through
 * EinstellungenDB and, on success, drop or replace the matching entries in GlobalCache. Automatic
 * pause deduction is resolved per employee: GetPausenDefinitionOfMitarbeiter picks which context's
 * definitions apply and caches them, ErmittleDauerAutoPausenabzug links them into ordered stages,
 * and FindPausenabzugDefinition picks the stage whose hour range holds the day's work time.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.SqlTypes;
using System.Globalization;
using System.Linq;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Database;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Database.Common;
using System.Data;
using EvroLor.UserManagement;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    /// <summary>
    /// Static-only service with no fields of its own; the state it reads and changes lives in
    /// GlobalCache, Database.DBCache, SingletonBusinessFacade and SyncManager.sqlSyncPeriod.
    /// </summary>
    public class EinstellungenService
    {
        /// <summary>
        /// Saves the global settings, but first copies MinusstundenVerrechnen to every Abteilung
        /// and/or every Mitarbeiter when the matching "Alle" flag is set. The copies are written
        /// before the global save and do not affect the returned value. So if the global save then
        /// fails, they stay written while the cache keeps the old global settings.
        /// </summary>
        public static bool GlobaleEinstellungenSpeichern(GlobaleEinstellungen einstellungen)
        {
            // Flag set: each department gets its own stored MinusstundenVerrechnen entry, which
            // ErmittleEinstellungen later reads in preference to the default.
            if (einstellungen.MinusstundenVerrechnenAlleAbteilungen)
            {
                foreach (Abteilung abteilung in AbteilungService.ErmittleAlleAbteilungen())
                {
                    // bool.ToString stores "True"/"False"; Boolean.Parse in ErmittleEinstellungen
                    // is case-insensitive, so these read back correctly. The department ID is cast
                    // because EinstellungSpeichern takes a ulong context ID.
                    EinstellungenDB.EinstellungSpeichern((ulong)abteilung.ID, KontextTyp.Abteilung, "MinusstundenVerrechnen", einstellungen.MinusstundenVerrechnen.ToString());
                }
            }
            if (einstellungen.MinusstundenVerrechnenAlleMitarbeiter)
            {
                // Same propagation for employees; the ID is passed without a cast.
                foreach (Mitarbeiter mitarbeiter in MitarbeiterService.ErmittleMitarbeiter())
                {
                    EinstellungenDB.EinstellungSpeichern(mitarbeiter.ID, KontextTyp.Mitarbeiter, "MinusstundenVerrechnen", einstellungen.MinusstundenVerrechnen.ToString());
                }
            }

            // The global settings object itself is saved only after the per-context copies above.
            bool result = EinstellungenDB.GlobaleEinstellungenSpeichern(einstellungen);
            if (result == true)
            {
                // The cache is replaced only when the save reports success. Other code
                // (GetStandardEinstellung for Abteilung and Mitarbeiter defaults, and the parent
                // merge in ErmittleEinstellungen) reads global values from this cache, so a failed
                // save leaves them seeing the previous settings.
                GlobalCache.Instance.GlobaleEinstellungen = einstellungen;
            }

            return result;
        }

        /// <summary>
        /// Saves one department's settings and, on success, removes cached settings for that
        /// department, its whole subtree and their employees.
        /// </summary>
        public static bool AbteilungEinstellungenSpeichern(AbteilungEinstellungen einstellungen, Abteilung abteilung)
        {
            bool myResult = EinstellungenDB.AbteilungEinstellungenSpeichern(einstellungen, abteilung);

            if (myResult == true)
            {
                // Invalidation runs only after a successful write, so a failed save leaves cached
                // entries untouched.
                UpdateEinstellungenDesMitarbeitersGlobalCache(abteilung);
            }

            return myResult;
        }

        /// <summary>
        /// Walks the department tree depth-first and removes the cached settings of every
        /// department in the subtree and of its Mitarbeiter, keyed by ID. The recursive calls take
        /// the same lock object again; C# lock (Monitor) is reentrant for the owning thread, so the
        /// nesting does not deadlock.
        /// </summary>
        public static void UpdateEinstellungenDesMitarbeitersGlobalCache(Abteilung abteilung)
        {
            lock (GlobalCache.Instance.EinstellungenDerAbteilung_lock)
            {
                // Delete Einstellungen my Department
                GlobalCache.Instance.EinstellungenDerAbteilung.Remove((ulong)abteilung.ID);

                // A null or empty Abteilungen collection ends the recursion at a leaf department.
                if (abteilung.Abteilungen != null && abteilung.Abteilungen.Count > 0)
                {
                    foreach (Abteilung subAbteilung in abteilung.Abteilungen)
                    {
                        // Each sub-department's call also clears that sub-department's own
                        // Mitarbeiter, so employees at every depth are covered.
                        UpdateEinstellungenDesMitarbeitersGlobalCache(subAbteilung);
                    }
                }
            }
            // Only the direct Mitarbeiter of this department are handled here; a null Mitarbeiter
            // collection would throw.
            foreach (Mitarbeiter mitarbeiter in abteilung.Mitarbeiter)
            {
                GlobalCache.Instance.EinstellungenDesMitarbeiters.Remove(mitarbeiter.ID);
            }
        }

        /// <summary>
        /// Saves one employee's settings and, on success, removes only that employee's cached
        /// settings entry.
        /// </summary>
        public static bool MitarbeiterEinstellungenSpeichern(MitarbeiterEinstellungen einstellungen, Mitarbeiter mitarbeiter)
        {
            var result = EinstellungenDB.MitarbeiterEinstellungenSpeichern(einstellungen, mitarbeiter);

            if (result)
            {
                GlobalCache.Instance.EinstellungenDesMitarbeiters.Remove(mitarbeiter.ID);
            }

            return result;
        }

        /// <summary>
        /// Builds a settings object for one context. For each key, the default from
        /// GetStandardEinstellung is taken first and a stored value for the context overrides it
        /// when its key is present. With fuerVerwaltung false, values from the parent chain and the
        /// global cache are merged in as the switches ask. With isTemp, the two switches come from
        /// the parameters instead of storage. Boolean.Parse, Double.Parse and Int32.Parse throw on
        /// malformed stored strings.
        /// </summary>
        public static GemeinsamenEinstellungen ErmittleEinstellungen(ulong kontextId, KontextTyp kontextTyp, bool fuerVerwaltung = true, bool isTemp = false, bool? SwitchAlgemeinEinstellungen = null, bool? SwitchUberstundenEinstellungen = null)
        {
            // The plain base object is only kept when kontextTyp is none of the three kinds, e.g.
            // KontextTyp.Null. The type-specific blocks below are guarded by the same checks, so
            // their casts match the concrete type created here.
            GemeinsamenEinstellungen result = new GemeinsamenEinstellungen();
            if (kontextTyp.IsGlobal())
            {
                result = new GlobaleEinstellungen();
            }
            else if (kontextTyp.IsAbteilung())
            {
                result = new AbteilungEinstellungen();
            }
            else if (kontextTyp.IsMitarbeiter())
            {
                result = new MitarbeiterEinstellungen();
            }

            // Stored values for this context, valid from the start of today (see
            // GetEinstellungenFuerKontext). Every key lookup below checks ContainsKey, so a
            // present key wins even when its value is empty, except where a length check is made.
            StringHashMapText dbData = new StringHashMapText(GetEinstellungenFuerKontext(kontextId, kontextTyp));

            // isTemp lets a caller evaluate settings with switch states that are not stored;
            // storage is then not consulted for them.
            if (isTemp)
            {
                // Passing null here triggers the parent merge below when fuerVerwaltung is false.
                result.SwitchAlgemeinEinstellungen = SwitchAlgemeinEinstellungen;
                result.SwitchUberstundenEinstellungen = SwitchUberstundenEinstellungen;
            }
            else
            {
                // SwitchAlgemeinEinstellungen is resolved in priority order. First the dedicated
                // key UebergeordnetAlgemein (parsed as is, unparsable gives null). Then the shared
                // key UebergeordnetVerwenden, where true maps to null and false stays false. Then
                // the context default. Example: no UebergeordnetAlgemein but
                // UebergeordnetVerwenden "True" gives null, which later makes the parent context
                // supply values.
                bool uebergeordnet;
                if (dbData.ContainsKey("UebergeordnetAlgemein"))
                {
                    if (Boolean.TryParse(dbData.Value("UebergeordnetAlgemein"), out uebergeordnet))
                    {
                        result.SwitchAlgemeinEinstellungen = uebergeordnet;
                    }
                    else
                    {
                        result.SwitchAlgemeinEinstellungen = null;
                    }
                }
                else if (dbData.ContainsKey("UebergeordnetVerwenden"))
                {
                    // For the shared key, true is turned into null rather than true, so it means
                    // "take from the parent", not the global overlay below.
                    if (Boolean.TryParse(dbData.Value("UebergeordnetVerwenden"), out uebergeordnet))
                    {
                        if (uebergeordnet)
                        {
                            result.SwitchAlgemeinEinstellungen = null;
                        }
                        else
                        {
                            result.SwitchAlgemeinEinstellungen = false;
                        }
                    }
                    else
                    {
                        result.SwitchAlgemeinEinstellungen = null;
                    }
                }
                else if (Boolean.TryParse(GetStandardEinstellung(kontextTyp, "UebergeordnetVerwenden"), out uebergeordnet))
                {
                    // Defaults: Global has "false", so global settings end up with false.
                    // Abteilung and Mitarbeiter have "null", which TryParse rejects, so they fall
                    // to the branch below and get null.
                    result.SwitchAlgemeinEinstellungen = uebergeordnet;
                }
                else
                {
                    result.SwitchAlgemeinEinstellungen = null;
                }

                // Same three-step resolution for SwitchUberstundenEinstellungen, with
                // UebergeordnetUberstunden as the dedicated key and the same shared fallback key.
                if (dbData.ContainsKey("UebergeordnetUberstunden"))
                {
                    if (Boolean.TryParse(dbData.Value("UebergeordnetUberstunden"), out uebergeordnet))
                    {
                        result.SwitchUberstundenEinstellungen = uebergeordnet;
                    }
                    else
                    {
                        result.SwitchUberstundenEinstellungen = null;
                    }
                }
                else if (dbData.ContainsKey("UebergeordnetVerwenden"))
                {
                    // As above, shared-key true becomes null and false stays false.
                    if (Boolean.TryParse(dbData.Value("UebergeordnetVerwenden"), out uebergeordnet))
                    {
                        if (uebergeordnet)
                        {
                            result.SwitchUberstundenEinstellungen = null;
                        }
                        else
                        {
                            result.SwitchUberstundenEinstellungen = false;
                        }
                    }
                    else
                    {
                        result.SwitchUberstundenEinstellungen = null;
                    }
                }
                else if (Boolean.TryParse(GetStandardEinstellung(kontextTyp, "UebergeordnetVerwenden"), out uebergeordnet))
                {
                    // Default per context as for the general switch: false for Global, null
                    // otherwise.
                    result.SwitchUberstundenEinstellungen = uebergeordnet;
                }
                else
                {
                    result.SwitchUberstundenEinstellungen = null;
                }
            }

            // For Abteilung, the default mirrors the cached global ZeiterfassungAktiv. For Global
            // and Mitarbeiter it is "false". A stored value overrides it, and an empty stored
            // value makes Boolean.Parse throw.
            bool value = Boolean.Parse(GetStandardEinstellung(kontextTyp, "ZeiterfassungAktiv"));
            if (dbData.ContainsKey("ZeiterfassungAktiv"))
            {
                value = Boolean.Parse(dbData.Value("ZeiterfassungAktiv"));
            }

            result.ZeiterfassungAktiv = value;

            // ZeiterfassungAktivSeit defaults to null for Global (empty default). For Abteilung
            // and Mitarbeiter it defaults to the cached global value, formatted with "u" in
            // GetStandardEinstellung and parsed back here with the same pattern.
            DateTimeOffset? aktivSeit = null;
            if (!string.IsNullOrWhiteSpace(GetStandardEinstellung(kontextTyp, "ZeiterfassungAktivSeit")))
            {
                aktivSeit = DateTimeOffset.ParseExact(GetStandardEinstellung(kontextTyp, "ZeiterfassungAktivSeit"), "u", CultureInfo.InvariantCulture);
            }
            // A stored value is used only when non-blank; a blank stored value keeps the default
            // rather than clearing it.
            if (dbData.ContainsKey("ZeiterfassungAktivSeit") && !string.IsNullOrWhiteSpace(dbData.Value("ZeiterfassungAktivSeit")))
            {
                aktivSeit = DateTimeOffset.ParseExact(dbData.Value("ZeiterfassungAktivSeit"), "u", CultureInfo.InvariantCulture);
                // The corrected clock time from DateTimeUtil.OffsetKCorrection is recombined with
                // the parsed value's original offset.
                aktivSeit = new DateTimeOffset(DateTimeUtil.OffsetKCorrection(aktivSeit.Value), aktivSeit.Value.Offset);
            }

            result.ZeiterfassungAktivSeit = aktivSeit;

            // Any value within two days of DateTimeOffset.MinValue (e.g. "0001-01-01 00:00:00Z")
            // is replaced by 1 February 1900, midnight. The DateTime built here has unspecified
            // Kind, so the new DateTimeOffset takes the local time zone's offset.
            if (result.ZeiterfassungAktivSeit.HasValue && result.ZeiterfassungAktivSeit.Value < DateTimeOffset.MinValue.AddDays(2))
            {
                DateTime adjustedFrom = new DateTime(1900, 2, 1, 0, 0, 0);
                result.ZeiterfassungAktivSeit = new DateTimeOffset(adjustedFrom);
            }

            // Global default is "false"; Abteilung and Mitarbeiter defaults copy the cached global
            // PredefinedAbsence. A stored value overrides it.
            bool butt = Boolean.Parse(GetStandardEinstellung(kontextTyp, "PredefinedAbsence"));
            if (dbData.ContainsKey("PredefinedAbsence"))
            {
                butt = Boolean.Parse(dbData.Value("PredefinedAbsence"));
            }

            result.PredefinedAbsence = butt;

            // The Überstunden account limit is nullable. A present but empty stored value gives
            // null, not the default. An absent key uses the default, which is empty in every
            // context table, so it also gives null. Double.Parse uses the current culture: under a
            // German culture "12,5" yields 12.5.
            double? ueberstukemax = null;
            if (dbData.ContainsKey("UeberstundenKontoMax"))
            {
                string value1 = dbData.Value("UeberstundenKontoMax");
                if (value1 != null && value1.Length > 0)
                {
                    ueberstukemax = Double.Parse(value1);
                }
            }
            else
            {
                string value1 = GetStandardEinstellung(kontextTyp, "UeberstundenKontoMax");
                if (value1 != null && value1.Length > 0)
                {
                    ueberstukemax = Double.Parse(value1);
                }
            }

            result.UeberstundenkontoMax = ueberstukemax;

            // Monthly Überstunden limit, resolved exactly like the account limit above: empty
            // means no limit (null).
            double? ueberstundemonatmax = null;

            if (dbData.ContainsKey("UeberstundenMax"))
            {
                string value1 = dbData.Value("UeberstundenMax");
                if (value1 != null && value1.Length > 0)
                {
                    ueberstundemonatmax = Double.Parse(value1);
                }
            }
            else
            {
                string value1 = GetStandardEinstellung(kontextTyp, "UeberstundenMax");
                if (value1 != null && value1.Length > 0)
                {
                    ueberstundemonatmax = Double.Parse(value1);
                }
            }

            result.UeberstundenMonatMax = ueberstundemonatmax;

            // This and the next three settings (MinusstundenVerrechnen, UeberstundenAuszahlen,
            // Ruestzeit) parse a default, but only a stored value is assigned to result. Without a
            // stored key, the property keeps the value the settings constructor gave it. The
            // default strings must still parse, or the call throws.
            double verfall = Double.Parse(GetStandardEinstellung(kontextTyp, "UeberstundenVerfall"));
            if (dbData.ContainsKey("UeberstundenVerfall"))
            {
                verfall = Double.Parse(dbData.Value("UeberstundenVerfall"));
                result.UeberstundenVerfall = verfall;
            }

            // Default "true" in all four tables; assigned to result only when stored.
            bool minVerr = Boolean.Parse(GetStandardEinstellung(kontextTyp, "MinusstundenVerrechnen"));
            if (dbData.ContainsKey("MinusstundenVerrechnen"))
            {
                minVerr = Boolean.Parse(dbData.Value("MinusstundenVerrechnen"));
                result.MinusstundenVerrechnen = minVerr;
            }

            // Default "false" in all four tables; assigned to result only when stored.
            bool auszahl = Boolean.Parse(GetStandardEinstellung(kontextTyp, "UeberstundenAuszahlen"));
            if (dbData.ContainsKey("UeberstundenAuszahlen"))
            {
                auszahl = Boolean.Parse(dbData.Value("UeberstundenAuszahlen"));
                result.UeberstundenAuszahlen = auszahl;
            }

            // Ruestzeit default is "0" in every table; parsed with Int32.Parse under the current
            // culture.
            int ruestz = Int32.Parse(GetStandardEinstellung(kontextTyp, "Ruestzeit"));
            if (dbData.ContainsKey("Ruestzeit"))
            {
                ruestz = Int32.Parse(dbData.Value("Ruestzeit"));
                result.Ruestzeit = ruestz;
            }

            // The four core-time bounds have empty defaults for Global and Abteilung. The
            // Mitarbeiter table has no entry, so it returns null. A present stored key replaces
            // the default whatever its content.
            double? kernarbeitszeit1Von = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "Kernarbeitszeit1Start"));
            if (dbData.ContainsKey("Kernarbeitszeit1Start"))
            {
                kernarbeitszeit1Von = ConvertNullable.ToNullableDouble(dbData.Value("Kernarbeitszeit1Start"));
            }
            result.Kernarbeitszeit1Von = kernarbeitszeit1Von;

            double? kernarbeitszeit1Bis = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "Kernarbeitszeit1Ende"));
            if (dbData.ContainsKey("Kernarbeitszeit1Ende"))
            {
                kernarbeitszeit1Bis = ConvertNullable.ToNullableDouble(dbData.Value("Kernarbeitszeit1Ende"));
            }
            result.Kernarbeitszeit1Bis = kernarbeitszeit1Bis;

            // Second core-time window, same pattern as the first.
            double? kernarbeitszeit2Von = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "Kernarbeitszeit2Start"));
            if (dbData.ContainsKey("Kernarbeitszeit2Start"))
            {
                kernarbeitszeit2Von = ConvertNullable.ToNullableDouble(dbData.Value("Kernarbeitszeit2Start"));
            }
            result.Kernarbeitszeit2Von = kernarbeitszeit2Von;

            double? kernarbeitszeit2Bis = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "Kernarbeitszeit2Ende"));
            if (dbData.ContainsKey("Kernarbeitszeit2Ende"))
            {
                kernarbeitszeit2Bis = ConvertNullable.ToNullableDouble(dbData.Value("Kernarbeitszeit2Ende"));
            }
            result.Kernarbeitszeit2Bis = kernarbeitszeit2Bis;
            
            // Per-type default for PauseSettingsParent: Global false, Abteilung true, Mitarbeiter
            // null; true is kept for any other type. GetPausenDefinitionOfMitarbeiter and
            // GetPausenDefinitionOfAbteilung read it as: true means global pause definitions, null
            // means walk up the department chain, false means the context's own definitions.
            bool? pauseSettingsParent = true;
            if (kontextTyp.IsGlobal())
            {
                pauseSettingsParent = false;
            }
            else if (kontextTyp.IsAbteilung())
            {
                pauseSettingsParent = true;
            }
            else if (kontextTyp.IsMitarbeiter())
            {
                pauseSettingsParent = null;
            }
             
            // A stored value that Boolean.TryParse rejects becomes null, which the pause lookup
            // treats as "ask the parent department".
            if (dbData.ContainsKey("PauseSettingsParent"))
            {
                if (Boolean.TryParse(dbData.Value("PauseSettingsParent"), out Boolean paySetPar))
                {
                    result.PauseSettingsParent = paySetPar;
                }
                else
                {
                    result.PauseSettingsParent = null;
                }
            }
            else
            {
                result.PauseSettingsParent = pauseSettingsParent;
            }
            
            // Effective-value mode: if either switch is still null, the parent context's settings
            // are loaded recursively (also with fuerVerwaltung false) and merged in. Because the
            // parent may itself have a null switch, the recursion climbs until a context resolves
            // both switches or the global level is reached.
            if (fuerVerwaltung == false)
            {
                if (result.SwitchAlgemeinEinstellungen == null || result.SwitchUberstundenEinstellungen == null)
                {
                    // kk_u, uId_u and uTyp_u hold the parent context returned by
                    // AbteilungService.GetUebergeordnetesKontext.
                    Kontext kk_u = AbteilungService.GetUebergeordnetesKontext(kontextId, kontextTyp);
                    ulong uId_u = kk_u.Id;
                    KontextTyp uTyp_u = kk_u.Typ;

                    if (uTyp_u.IsMitarbeiter())
                    {
                        // The cast holds because ErmittleEinstellungen creates a
                        // MitarbeiterEinstellungen for a Mitarbeiter context type.
                        var mitarbeiterEinstellungen = (MitarbeiterEinstellungen)ErmittleEinstellungen(uId_u, uTyp_u, fuerVerwaltung);
                        result.UeberschreibeGemeinsEinstellungen(mitarbeiterEinstellungen, result.SwitchAlgemeinEinstellungen, result.SwitchUberstundenEinstellungen);
                    }
                    else if (uTyp_u.IsAbteilung())
                    {
                        var abteilungEinstellungen = (AbteilungEinstellungen)ErmittleEinstellungen(uId_u, uTyp_u, fuerVerwaltung);
                        result.UeberschreibeGemeinsEinstellungen(abteilungEinstellungen, result.SwitchAlgemeinEinstellungen, result.SwitchUberstundenEinstellungen);
                    }
                    else if (uTyp_u.IsGlobal())
                    {
                        // At the top, the cached global settings are used instead of re-reading
                        // storage. The global defaults resolve both switches to false, so the
                        // recursion does not continue past this level.
                        GlobaleEinstellungen globaleEinstellungen = GlobalCache.Instance.GlobaleEinstellungen;
                        result.UeberschreibeGemeinsEinstellungen(globaleEinstellungen, result.SwitchAlgemeinEinstellungen, result.SwitchUberstundenEinstellungen);
                    }
                }
            }

            // Runs after the parent merge, so with a switch set to true the global values are
            // applied last. When one switch is true and the other null, both the parent merge and
            // this global overlay run.
            if(fuerVerwaltung == false)
            {
                if(result.SwitchAlgemeinEinstellungen == true || result.SwitchUberstundenEinstellungen == true)
                {
                    GlobaleEinstellungen globaleEinstellungen = GlobalCache.Instance.GlobaleEinstellungen;
                    result.UeberschreibeGemeinsEinstellungenForGlobal(globaleEinstellungen, result.SwitchAlgemeinEinstellungen, result.SwitchUberstundenEinstellungen);
                }
            }

            // Global-only keys. Each takes the Global default from GetStandardEinstellung and is
            // overridden by a present stored key. The Boolean ones throw on unparsable stored
            // text.
            if (kontextTyp.IsGlobal())
            {
                // Both saldo flags default to "true".
                bool aktTagImSaldoBeruecksichtigen = Boolean.Parse(GetStandardEinstellung(kontextTyp, "AktTagImSaldoBeruecksichtigen"));
                if (dbData.ContainsKey("AktTagImSaldoBeruecksichtigen"))
                {
                    aktTagImSaldoBeruecksichtigen = Boolean.Parse(dbData.Value("AktTagImSaldoBeruecksichtigen"));
                }

                ((GlobaleEinstellungen)result).AktTagImSaldoBeruecksichtigen = aktTagImSaldoBeruecksichtigen;

                bool gleichTageImSaldoBeruecksichtigen = Boolean.Parse(GetStandardEinstellung(kontextTyp, "GleichTageImSaldoBeruecksichtigen"));
                if (dbData.ContainsKey("GleichTageImSaldoBeruecksichtigen"))
                {
                    gleichTageImSaldoBeruecksichtigen = Boolean.Parse(dbData.Value("GleichTageImSaldoBeruecksichtigen"));
                }

                ((GlobaleEinstellungen)result).GleichTageImSaldoBeruecksichtigen = gleichTageImSaldoBeruecksichtigen;

                // Default strings are "450" and "9.19" formatted with the current culture; the
                // stored value, when present, replaces them even if empty.
                double? maximallohnGeringfBesch = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "MaximallohnGeringfBesch"));
                if (dbData.ContainsKey("MaximallohnGeringfBesch"))
                {
                    maximallohnGeringfBesch = ConvertNullable.ToNullableDouble(dbData.Value("MaximallohnGeringfBesch"));
                }

                ((GlobaleEinstellungen)result).MaximallohnGeringfBeschaeftigung = maximallohnGeringfBesch;

                double? mindestlohn = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "Mindestlohn"));
                if (dbData.ContainsKey("Mindestlohn"))
                {
                    mindestlohn = ConvertNullable.ToNullableDouble(dbData.Value("Mindestlohn"));
                }

                ((GlobaleEinstellungen)result).Mindestlohn = mindestlohn;

                // Global default method number is "1".
                int? beberechnungsverfAutomPausenabzug = ConvertNullable.ToNullableInt(GetStandardEinstellung(kontextTyp, "BerechnungsverfAutomPausenabzug"));
                if (dbData.ContainsKey("BerechnungsverfAutomPausenabzug"))
                {
                    beberechnungsverfAutomPausenabzug = ConvertNullable.ToNullableInt(dbData.Value("BerechnungsverfAutomPausenabzug"));
                }

                ((GlobaleEinstellungen)result).BerechnungsverfAutomPausenabzug = beberechnungsverfAutomPausenabzug;

                // Surcharge flags: ZuschlagAktiv defaults "false", ZuschlagAutoUmwandlung "false",
                // ZuschlagMitRuestzeit "true", ZuschlagMitVormonatssaldo "true",
                // DoubleHolidaySurchargeOnWeekend "false".
                bool zuschlagAktiv = Boolean.Parse(GetStandardEinstellung(kontextTyp, "ZuschlagAktiv"));
                if (dbData.ContainsKey("ZuschlagAktiv"))
                {
                    zuschlagAktiv = Boolean.Parse(dbData.Value("ZuschlagAktiv"));
                }

                ((GlobaleEinstellungen)result).ZuschlagIsAktiv = zuschlagAktiv;

                bool zuschlagAutoUmwandlung = Boolean.Parse(GetStandardEinstellung(kontextTyp, "ZuschlagAutoUmwandlung"));
                if (dbData.ContainsKey("ZuschlagAutoUmwandlung"))
                {
                    zuschlagAutoUmwandlung = Boolean.Parse(dbData.Value("ZuschlagAutoUmwandlung"));
                }

                ((GlobaleEinstellungen)result).ZuschlagAutoUmwandlung = zuschlagAutoUmwandlung;

                bool zuschlagMitRuestzeit = Boolean.Parse(GetStandardEinstellung(kontextTyp, "ZuschlagMitRuestzeit"));
                if (dbData.ContainsKey("ZuschlagMitRuestzeit"))
                {
                    zuschlagMitRuestzeit = Boolean.Parse(dbData.Value("ZuschlagMitRuestzeit"));
                }

                ((GlobaleEinstellungen)result).ZuschlagMitRuestzeit = zuschlagMitRuestzeit;

                bool zuschlagMitVormonatssaldo = Boolean.Parse(GetStandardEinstellung(kontextTyp, "ZuschlagMitVormonatssaldo"));
                if (dbData.ContainsKey("ZuschlagMitVormonatssaldo"))
                {
                    zuschlagMitVormonatssaldo = Boolean.Parse(dbData.Value("ZuschlagMitVormonatssaldo"));
                }

                ((GlobaleEinstellungen)result).ZuschlagMitVormonatssaldo = zuschlagMitVormonatssaldo;

                bool DoubleHolydaySurchargeOnWeekend = Boolean.Parse(GetStandardEinstellung(kontextTyp, "DoubleHolidaySurchargeOnWeekend"));
                if (dbData.ContainsKey("DoubleHolidaySurchargeOnWeekend"))
                {
                    DoubleHolydaySurchargeOnWeekend = Boolean.Parse(dbData.Value("DoubleHolidaySurchargeOnWeekend"));
                }

                ((GlobaleEinstellungen)result).DoubleHolidaySurchargeOnWeekend = DoubleHolydaySurchargeOnWeekend;

                // IstNettoZeitGlobalAktiviert depends on the license. Without the license it is
                // null. With it, it takes the stored value, or null when no key is stored; the
                // default table's "null" is not consulted here. A present but unparsable stored
                // value makes Boolean.Parse throw.
                if (LicService.IsNettoZeitLizenzAktiviert())
                {
                    if (dbData.ContainsKey("NettozeitAktiviert"))
                    {
                        ((GlobaleEinstellungen)result).IstNettoZeitGlobalAktiviert = Boolean.Parse(dbData.Value("NettozeitAktiviert"));
                    }
                    else
                    {
                        ((GlobaleEinstellungen)result).IstNettoZeitGlobalAktiviert = null;
                    }
                }
                else
                {
                    ((GlobaleEinstellungen)result).IstNettoZeitGlobalAktiviert = null;
                }

                // Default "30". If the conversion yields null (for example for a stored empty
                // value), reading .Value below throws InvalidOperationException.
                int? cacheSqlCycle = ConvertNullable.ToNullableInt(GetStandardEinstellung(kontextTyp, "SQLTimeSynchronization"));
                if (dbData.ContainsKey("SQLTimeSynchronization"))
                {
                    cacheSqlCycle = ConvertNullable.ToNullableInt(dbData.Value("SQLTimeSynchronization"));
                }
                int sqlSyncTime = cacheSqlCycle.Value;
                ((GlobaleEinstellungen)result).SQLTimeSynchronization = sqlSyncTime;

                // As a side effect of reading global settings, values of 15 or more set the shared
                // SyncManager.sqlSyncPeriod in seconds, e.g. 60 gives one minute. A value such as
                // 10 is kept in the settings object but leaves the running period unchanged. This
                // also happens when the settings are read for administration.
                if (sqlSyncTime >= 15)
                {
                    SyncManager.sqlSyncPeriod = new TimeSpan(0, 0, sqlSyncTime);
                }

                // Default "30", taken through .Value the same way. After it, the role flags for
                // leaders and assistants are read with GetGlobalParameter: any value other than
                // "0", including null, yields true.
                int? ArbeitszeitSyncCycle = ConvertNullable.ToNullableInt(GetStandardEinstellung(kontextTyp, "TimesCalcSynchronization"));
                if (dbData.ContainsKey("TimesCalcSynchronization"))
                {
                    ArbeitszeitSyncCycle = ConvertNullable.ToNullableInt(dbData.Value("TimesCalcSynchronization"));
                }

                ((GlobaleEinstellungen)result).WorkTimeCalcSynchronization = ArbeitszeitSyncCycle.Value;

                ((GlobaleEinstellungen)result).LeaderCanZEEntryView = EinstellungenService.GetGlobalParameter("LEADER_CAN_ZE_ENTRY_VIEW") != "0";
                ((GlobaleEinstellungen)result).AsistentCanZEEntryView = EinstellungenService.GetGlobalParameter("ASISTENT_CAN_ZE_ENTRY_VIEW") != "0";

                ((GlobaleEinstellungen)result).LeaderCanZEEntryEdit = EinstellungenService.GetGlobalParameter("LEADER_CAN_ZE_ENTRY_EDIT") != "0";
                ((GlobaleEinstellungen)result).AsistentCanZEEntryEdit = EinstellungenService.GetGlobalParameter("ASISTENT_CAN_ZE_ENTRY_EDIT") != "0";

                ((GlobaleEinstellungen)result).LeaderCanOwnZEEntryEdit = EinstellungenService.GetGlobalParameter("LEADER_CAN_OWN_ZE_ENTRY_EDIT") != "0";
                ((GlobaleEinstellungen)result).AsistentCanOwnZEEntryEdit = EinstellungenService.GetGlobalParameter("ASISTENT_CAN_OWN_ZE_ENTRY_EDIT") != "0";

                ((GlobaleEinstellungen)result).LeaderCanZEProjektEdit = EinstellungenService.GetGlobalParameter("LEADER_CAN_ZE_PROJECT_EDIT") != "0";
                ((GlobaleEinstellungen)result).AsistentCanZEProjektEdit = EinstellungenService.GetGlobalParameter("ASISTENT_CAN_ZE_PROJECT_EDIT") != "0";

                // MaxArbeitsZeit has no default; the property is set only when a stored key
                // exists.
                if (dbData.ContainsKey("MaxArbeitsZeit"))
                {
                    double? maxArbZeit = null;
                    maxArbZeit = ConvertNullable.ToNullableDouble(dbData.Value("MaxArbeitsZeit"));
                    ((GlobaleEinstellungen)result).MaxArtbeitZeit = maxArbZeit;
                }

            }
            else if (kontextTyp.IsAbteilung())
            {
                // Abteilung-only net-time windows: fourteen keys, a Von and a Bis for each suffix
                // MO, DI, MI, DO, FR, SA and SO. Every default is empty, and a present stored key
                // always replaces the default.
                double? nettozeitVon_MO = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitVon_MO"));
                if (dbData.ContainsKey("NettozeitVon_MO"))
                {
                    nettozeitVon_MO = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitVon_MO"));
                }

                ((AbteilungEinstellungen)result).NettoZeitVon_MO = nettozeitVon_MO;

                double? nettozeitBis_MO = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitBis_MO"));
                if (dbData.ContainsKey("NettozeitBis_MO"))
                {
                    nettozeitBis_MO = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitBis_MO"));
                }

                ((AbteilungEinstellungen)result).NettoZeitBis_MO = nettozeitBis_MO;

                double? nettozeitVon_DI = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitVon_DI"));
                if (dbData.ContainsKey("NettozeitVon_DI"))
                {
                    nettozeitVon_DI = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitVon_DI"));
                }

                ((AbteilungEinstellungen)result).NettoZeitVon_DI = nettozeitVon_DI;

                double? nettozeitBis_DI = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitBis_DI"));
                if (dbData.ContainsKey("NettozeitBis_DI"))
                {
                    nettozeitBis_DI = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitBis_DI"));
                }

                ((AbteilungEinstellungen)result).NettoZeitBis_DI = nettozeitBis_DI;

                double? nettozeitVon_MI = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitVon_MI"));
                if (dbData.ContainsKey("NettozeitVon_MI"))
                {
                    nettozeitVon_MI = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitVon_MI"));
                }

                ((AbteilungEinstellungen)result).NettoZeitVon_MI = nettozeitVon_MI;

                double? nettozeitBis_MI = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitBis_MI"));
                if (dbData.ContainsKey("NettozeitBis_MI"))
                {
                    nettozeitBis_MI = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitBis_MI"));
                }

                ((AbteilungEinstellungen)result).NettoZeitBis_MI = nettozeitBis_MI;

                double? nettozeitVon_DO = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitVon_DO"));
                if (dbData.ContainsKey("NettozeitVon_DO"))
                {
                    nettozeitVon_DO = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitVon_DO"));
                }

                ((AbteilungEinstellungen)result).NettoZeitVon_DO = nettozeitVon_DO;

                double? nettozeitBis_DO = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitBis_DO"));
                if (dbData.ContainsKey("NettozeitBis_DO"))
                {
                    nettozeitBis_DO = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitBis_DO"));
                }

                ((AbteilungEinstellungen)result).NettoZeitBis_DO = nettozeitBis_DO;

                double? nettozeitVon_FR = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitVon_FR"));
                if (dbData.ContainsKey("NettozeitVon_FR"))
                {
                    nettozeitVon_FR = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitVon_FR"));
                }

                ((AbteilungEinstellungen)result).NettoZeitVon_FR = nettozeitVon_FR;

                double? nettozeitBis_FR = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitBis_FR"));
                if (dbData.ContainsKey("NettozeitBis_FR"))
                {
                    nettozeitBis_FR = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitBis_FR"));
                }

                ((AbteilungEinstellungen)result).NettoZeitBis_FR = nettozeitBis_FR;

                double? nettozeitVon_SA = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitVon_SA"));
                if (dbData.ContainsKey("NettozeitVon_SA"))
                {
                    nettozeitVon_SA = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitVon_SA"));
                }

                ((AbteilungEinstellungen)result).NettoZeitVon_SA = nettozeitVon_SA;

                double? nettozeitBis_SA = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitBis_SA"));
                if (dbData.ContainsKey("NettozeitBis_SA"))
                {
                    nettozeitBis_SA = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitBis_SA"));
                }

                ((AbteilungEinstellungen)result).NettoZeitBis_SA = nettozeitBis_SA;

                double? nettozeitVon_SO = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitVon_SO"));
                if (dbData.ContainsKey("NettozeitVon_SO"))
                {
                    nettozeitVon_SO = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitVon_SO"));
                }

                ((AbteilungEinstellungen)result).NettoZeitVon_SO = nettozeitVon_SO;

                double? nettozeitBis_SO = ConvertNullable.ToNullableDouble(GetStandardEinstellung(kontextTyp, "NettozeitBis_SO"));
                if (dbData.ContainsKey("NettozeitBis_SO"))
                {
                    nettozeitBis_SO = ConvertNullable.ToNullableDouble(dbData.Value("NettozeitBis_SO"));
                }

                ((AbteilungEinstellungen)result).NettoZeitBis_SO = nettozeitBis_SO;

                // No ContainsKey check here: the fallback template applies only when Value yields
                // null, so an empty stored string is kept as is. The template carries the
                // placeholders %StartZeit% and %StartNettoZeit%.
                string anfangsZeitText = dbData.Value("AnfangsZeitText");
                if (anfangsZeitText == null)
                {
                    anfangsZeitText = "Ankunftszeit %StartZeit% Uhr auf frühest festgelegten Arbeitsbeginn %StartNettoZeit% Uhr korrigiert";
                }
                ((AbteilungEinstellungen)result).AnfangsZeitText = anfangsZeitText;

                string endeZeitText = dbData.Value("EndeZeitText");
                if (endeZeitText == null)
                {
                    // Fallback template for the end-time correction text, with the placeholders
                    // %EndZeit% and %EndNettoZeit%.
                    endeZeitText = "Gehzeit %EndZeit% Uhr auf spätestens festgelegtes Arbeitsende %EndNettoZeit% Uhr korrigiert";
                }
                ((AbteilungEinstellungen)result).EndeZeitText = endeZeitText;

                // The Abteilung default table has no entry for this key, so GetStandardEinstellung
                // returns null and only a stored value can set a number.
                int? beberechnungsverfAutomPausenabzug = ConvertNullable.ToNullableInt(GetStandardEinstellung(kontextTyp, "BerechnungsverfAutomPausenabzug"));
                if (dbData.ContainsKey("BerechnungsverfAutomPausenabzug"))
                {
                    beberechnungsverfAutomPausenabzug = ConvertNullable.ToNullableInt(dbData.Value("BerechnungsverfAutomPausenabzug"));
                }

                ((AbteilungEinstellungen)result).BerechnungsverfAutomPausenabzug = beberechnungsverfAutomPausenabzug;
            }
            else if (kontextTyp.IsMitarbeiter())
            {
                // Mitarbeiter-only flags. Defaults: Jugendlicher false, Mutter false,
                // Sozialversicherungspflicht true, Mindestlohnpflicht true, Kleinstarbeitnehmer
                // false, NettozeitAktiv false, KeineZeitBuchungen false, KernArbeitsZeitMailSenden
                // true. Stored values override them.
                bool jugendicher = Boolean.Parse(GetStandardEinstellung(kontextTyp, "Jugendlicher"));
                if (dbData.ContainsKey("Jugendlicher"))
                {
                    jugendicher = Boolean.Parse(dbData.Value("Jugendlicher"));
                }

                ((MitarbeiterEinstellungen)result).Jugendlicher = jugendicher;

                bool mutter = Boolean.Parse(GetStandardEinstellung(kontextTyp, "Mutter"));
                if (dbData.ContainsKey("Mutter"))
                {
                    mutter = Boolean.Parse(dbData.Value("Mutter"));
                }

                ((MitarbeiterEinstellungen)result).Mutter = mutter;

                bool sv = Boolean.Parse(GetStandardEinstellung(kontextTyp, "Sozialversicherungspflicht"));
                if (dbData.ContainsKey("Sozialversicherungspflicht"))
                {
                    sv = Boolean.Parse(dbData.Value("Sozialversicherungspflicht"));
                }

                ((MitarbeiterEinstellungen)result).Sozialversicherungspflicht = sv;

                bool mlp = Boolean.Parse(GetStandardEinstellung(kontextTyp, "Mindestlohnpflicht"));
                if (dbData.ContainsKey("Mindestlohnpflicht"))
                {
                    mlp = Boolean.Parse(dbData.Value("Mindestlohnpflicht"));
                }

                ((MitarbeiterEinstellungen)result).Mindestlohnpflicht = mlp;

                // Default is DateTimeOffset.MinValue formatted "u" ("0001-01-01 00:00:00Z").
                // Unlike ZeiterfassungAktivSeit, this uses culture-dependent DateTimeOffset.Parse
                // rather than ParseExact. The value lands in LetzteLangfristigePruefung.
                DateTimeOffset letzteNachtPruefung = DateTimeOffset.Parse(GetStandardEinstellung(kontextTyp, "LetzteNachtpruefung"));
                if (dbData.ContainsKey("LetzteNachtpruefung"))
                {
                    letzteNachtPruefung = DateTimeOffset.Parse(dbData.Value("LetzteNachtpruefung"));
                }

                ((MitarbeiterEinstellungen)result).LetzteLangfristigePruefung = letzteNachtPruefung;

                bool kleinstArbeitnehmer = Boolean.Parse(GetStandardEinstellung(kontextTyp, "Kleinstarbeitnehmer"));
                if (dbData.ContainsKey("Kleinstarbeitnehmer"))
                {
                    kleinstArbeitnehmer = Boolean.Parse(dbData.Value("Kleinstarbeitnehmer"));
                }
                ((MitarbeiterEinstellungen)result).Kleinstarbeitnehmer = kleinstArbeitnehmer;

                bool nettozeitAktiv = Boolean.Parse(GetStandardEinstellung(kontextTyp, "NettozeitAktiv"));
                if (dbData.ContainsKey("NettozeitAktiv"))
                {
                    nettozeitAktiv = Boolean.Parse(dbData.Value("NettozeitAktiv"));
                }
                ((MitarbeiterEinstellungen)result).NettoZeitAktiv = nettozeitAktiv;

                // No Mitarbeiter default entry exists for this key, so the default is null and
                // only a stored value sets it.
                int? beberechnungsverfAutomPausenabzug = ConvertNullable.ToNullableInt(GetStandardEinstellung(kontextTyp, "BerechnungsverfAutomPausenabzug"));
                if (dbData.ContainsKey("BerechnungsverfAutomPausenabzug"))
                {
                    beberechnungsverfAutomPausenabzug = ConvertNullable.ToNullableInt(dbData.Value("BerechnungsverfAutomPausenabzug"));
                }

                ((MitarbeiterEinstellungen)result).BerechnungsverfAutomPausenabzug = beberechnungsverfAutomPausenabzug;

                bool keineZeitBuchungen = Boolean.Parse(GetStandardEinstellung(kontextTyp, "KeineZeitBuchungen"));
                if (dbData.ContainsKey("KeineZeitBuchungen"))
                {
                    keineZeitBuchungen = Boolean.Parse(dbData.Value("KeineZeitBuchungen"));
                }
                ((MitarbeiterEinstellungen)result).KeineZeitBuchungen = keineZeitBuchungen;

                bool kernArbeitszeitMailSenden = Boolean.Parse(GetStandardEinstellung(kontextTyp, "KernArbeitsZeitMailSenden"));
                if (dbData.ContainsKey("KernArbeitsZeitMailSenden"))
                {
                    kernArbeitszeitMailSenden = Boolean.Parse(dbData.Value("KernArbeitsZeitMailSenden"));
                }
                ((MitarbeiterEinstellungen)result).KernArbeitszeit_MailSenden = kernArbeitszeitMailSenden;

                // ZuschlagAktivMA has no default: it stays null unless a stored value parses as a
                // bool, so unparsable text leaves it null instead of throwing.
                bool? zuschlagAktivMitarbeiter = null;
                if (dbData.ContainsKey("ZuschlagAktivMA") && Boolean.TryParse(dbData.Value("ZuschlagAktivMA"), out Boolean zusAktivMA))
                {
                    zuschlagAktivMitarbeiter = zusAktivMA;
                }
                ((MitarbeiterEinstellungen)result).ZuschlagAktivMA = zuschlagAktivMitarbeiter;
            }
            // The object's concrete type follows kontextTyp, so callers may cast it as the
            // wrappers below do.
            return result;
        }

        /// <summary>
        /// Returns the pause-deduction definitions that apply to one user on a given day. The full
        /// list per user is cached in DBCache.PauseDefinitioCache, and the date filter is applied
        /// afterwards. The list's source follows PauseSettingsParent: true means global, null means
        /// the user's department chain, false means the user's own definitions.
        /// </summary>
        public static List<PausenabzugDefinition> GetPausenDefinitionOfMitarbeiter(ulong userId, DateTime tagesdatum)
        {
            List<PausenabzugDefinition> defsAlternativen;
            // The cache is a list of key/value pairs searched linearly, once by Exists and again
            // by Find.
            if (Database.DBCache.Instance.PauseDefinitioCache.Exists(a => a.Key == userId))
            {
                defsAlternativen = Database.DBCache.Instance.PauseDefinitioCache.Find(a => a.Key == userId).Value;
            }
            else
            {
                // Used to choose Jugendliche versus Standard definitions and to read
                // PauseSettingsParent.
                MitarbeiterEinstellungen mitarbeiterEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(userId, false);

                PausenabzugArt pausenabzugArt = PausenabzugArt.Standard;
                if (mitarbeiterEinstellungen.Jugendlicher)
                {
                    pausenabzugArt = PausenabzugArt.Jugendliche;
                }
                else
                {
                    pausenabzugArt = PausenabzugArt.Standard;
                }


                if (mitarbeiterEinstellungen.PauseSettingsParent == true)
                {
                    defsAlternativen = EinstellungenDB.GetDefsAlternativen(KontextTyp.Global, 0, pausenabzugArt);
                }
                else if (mitarbeiterEinstellungen.PauseSettingsParent == null)
                {
                    // The department ID is an int from the user's OrgUnit;
                    // GetPausenDefinitionOfAbteilung walks upward from there.
                    int unitId = MitarbeiterService.GetUser(userId).OrgUnit.ID;

                    defsAlternativen = GetPausenDefinitionOfAbteilung(pausenabzugArt, unitId);
                }
                else
                {
                    defsAlternativen = EinstellungenDB.GetDefsAlternativen(KontextTyp.Mitarbeiter, userId, pausenabzugArt);
                }

                // The undated list is cached, so later calls for any day reuse it without reading
                // settings again.
                Database.DBCache.Instance.PauseDefinitioCache.Add(new KeyValuePair<ulong, List<PausenabzugDefinition>>(userId, defsAlternativen));
            }

            // FindAll returns a new list holding only definitions valid on or before the day.
            // ErmittleDauerAutoPausenabzug removes items from this copy, leaving the cached list
            // intact, though the definition objects themselves are shared with the cache.
            defsAlternativen = defsAlternativen.FindAll(r => r.gueltigVon <= tagesdatum);

            return defsAlternativen;
        }

        /// <summary>
        /// Resolves a department's pause definitions through PauseSettingsParent. True gives global
        /// definitions. False gives this department's own. Null recurses into the parent unit until
        /// a unit answers. Example: unit 7 is null and its parent 3 is false, which yields unit 3's
        /// definitions. Unit 0 yields global definitions, and a parent ID below zero yields an
        /// empty list.
        /// </summary>
        static List<PausenabzugDefinition> GetPausenDefinitionOfAbteilung(PausenabzugArt art, int unitId)
        {
            List<PausenabzugDefinition> defsAlternativen;
            // Settings come through SingletonBusinessFacade rather than ErmittleEinstellungen
            // directly.
            AbteilungEinstellungen settingsU = SingletonBusinessFacade.Instance.GetAbteilungEinstellungen((ulong)unitId);
            if (settingsU.PauseSettingsParent == true)
            {
                defsAlternativen = EinstellungenDB.GetDefsAlternativen(KontextTyp.Global, 0, art);
            }
            else if (settingsU.PauseSettingsParent == null)
            {
                // Unit 0 is treated as the top, so a null setting there falls back to global
                // definitions instead of recursing further.
                if (unitId == 0)
                {
                    defsAlternativen = EinstellungenDB.GetDefsAlternativen(KontextTyp.Global, 0, art);
                }
                else
                {
                    var parentUnitId = AbteilungService.GetParentOrganisationalUnitID(unitId);
                    // A parent ID of -1 or lower ends the chain with no definitions, so the user
                    // gets no automatic deduction stages.
                    if (parentUnitId > -1)
                    {
                        defsAlternativen = GetPausenDefinitionOfAbteilung(art, parentUnitId);
                    }
                    else
                    {
                        defsAlternativen = new List<PausenabzugDefinition>();
                    }
                }

            }
            else
            {
                defsAlternativen = EinstellungenDB.GetDefsAlternativen(KontextTyp.Abteilung, (ulong)unitId, art);
            }
            return defsAlternativen;
        }

        /// <summary>
        /// Finds the pause-deduction stage for a day's work time. The definitions valid that day
        /// are linked into a chain of stages, newer versions replace older ones with the same
        /// start, and each stage is given the previous stage's deduction. Example with ranges in
        /// hours: A 0–6 older, B 0–6 newer, C 6–9, D 9–24. Pass 1 takes B over A. Pass 2 takes C
        /// (start 6 equals B's end). Pass 3 takes D. Stages B, C, D result, and 7 hours of work
        /// selects C.
        /// </summary>
        public static PausenabzugDefinition ErmittleDauerAutoPausenabzug(ulong userId, DateTime tagesdatum, TimeSpan tagesarbeitszeit)
        {
            // The date-filtered copy, safe to shrink by Remove below.
            List<PausenabzugDefinition> defsAlternativen = GetPausenDefinitionOfMitarbeiter(userId, tagesdatum);

            // Stages collected in chaining order; they are re-sorted by azVon after the loop.
            var definitionenStufenweise = new List<PausenabzugDefinition>();

            PausenabzugDefinition previousDefinition = null;
            PausenabzugDefinition previousDefinitionOriginal = null;
            PausenabzugDefinition foreachDefinition = null;

            // A one-minute tolerance: a candidate also chains when its start lies exactly one
            // minute before or after the previous stage's start, compared as TimeSpans from
            // FromDoubleHours.
            TimeSpan margin = new TimeSpan(0, 1, 0);
            bool exit = false;
            // Each pass picks at most one definition and removes it from the working list, so the
            // loop ends after at most one pass more than the number of definitions.
            while (!exit)
            {
                foreachDefinition = null;
                foreach (PausenabzugDefinition definition in defsAlternativen)
                {
                    // Chaining rule after the first stage: the first remaining entry whose azVon
                    // equals the previous stage's azBis, or is one minute off the previous stage's
                    // azVon. Entries before that match are skipped.
                    if (foreachDefinition == null && previousDefinition != null
                            && ((Double)definition.azVon == (Double)previousDefinition.azBis
                                || TimeSpanUtil.FromDoubleHours((Double)previousDefinition.azVon).Add(-margin) == TimeSpanUtil.FromDoubleHours((Double)definition.azVon)
                                || TimeSpanUtil.FromDoubleHours((Double)previousDefinition.azVon).Add(+margin) == TimeSpanUtil.FromDoubleHours((Double)definition.azVon)))
                    {
                        foreachDefinition = definition;
                    }

                    // First pass: the first entry in list order starts the chain; ordering of the
                    // incoming list therefore decides where the chain begins.
                    if (foreachDefinition == null && definitionenStufenweise.Count == 0)
                    {
                        foreachDefinition = definition;
                    }
                    else if (foreachDefinition != null)
                    {
                        // Once a candidate is chosen, the scan stops at the first entry with a
                        // different start (beyond the one-minute tolerance). So only a run of
                        // adjacent entries with the same start competes, and the list must hold
                        // such versions next to each other.
                        if (definition.azVon != foreachDefinition.azVon
                                      && TimeSpanUtil.FromDoubleHours((Double)definition.azVon).Add(-margin) != TimeSpanUtil.FromDoubleHours((Double)foreachDefinition.azVon)
                                      && TimeSpanUtil.FromDoubleHours((Double)definition.azVon).Add(+margin) != TimeSpanUtil.FromDoubleHours((Double)foreachDefinition.azVon))
                        {
                            break;
                        }

                        // Among versions with the same start, the one with the latest gueltigVon
                        // wins; on equal dates the earlier one in the list is kept.
                        if (DateTime.Compare(definition.gueltigVon, foreachDefinition.gueltigVon) > 0)
                        {
                            foreachDefinition = definition;
                        }
                    }
                }//foreach in defsAlternativen

                if (foreachDefinition != null)
                {
                    definitionenStufenweise.Add(foreachDefinition);
                    // Removing the chosen stage keeps later passes from picking it again.
                    defsAlternativen.Remove(foreachDefinition);

                    previousDefinition = foreachDefinition;
                }
                else
                {
                    // No chainable entry was found: the chain is complete. With an empty list this
                    // happens on the first pass and the result is null.
                    exit = true;
                    break;
                }
            }

            // Stages are ordered by start so that each one's pausenabzugStufeVorher refers to the
            // stage below it in hours.
            definitionenStufenweise = definitionenStufenweise.OrderBy(d => { return d.azVon; }).ToList();
            PausenabzugDefinition previous = null;
            foreach (PausenabzugDefinition pDef in definitionenStufenweise)
            {
                if (previous != null)
                {
                    // Writes into the definition objects themselves, which are the same instances
                    // held in PauseDefinitioCache. Example: B deducts 30 and C 45, so C gets 30
                    // and B gets 0.
                    pDef.pausenabzugStufeVorher = previous.pausenabzug;
                }
                else
                {
                    pDef.pausenabzugStufeVorher = 0;
                }
                previous = pDef;
            }


            // The first stage in ascending-start order whose range contains the work time wins.
            return FindPausenabzugDefinition(definitionenStufenweise, tagesarbeitszeit);
        }


        /// <summary>
        /// Returns the first definition whose hour range holds the work time, comparing in ticks.
        /// The lower bound is exclusive and the upper bound inclusive, a null bound is open, and
        /// both null matches anything. Example: exactly 6 h matches 0–6, not 6–9. Zero work time
        /// matches no range starting at 0, and the result is null when nothing matches.
        /// </summary>
        private static PausenabzugDefinition FindPausenabzugDefinition(List<PausenabzugDefinition> defsAlternativen, TimeSpan tagesarbeitszeit)
        {
            PausenabzugDefinition result = null;

            long tagesarbeitszeitInTicks = tagesarbeitszeit.Ticks;

            foreach (PausenabzugDefinition definitionAlternative in defsAlternativen)
            {
                if (definitionAlternative.azBis != null)
                {
                    // Hours to ticks: 6.5 h × 36,000,000,000 ticks per hour = 234,000,000,000.
                    // Convert.ToInt64 rounds to the nearest integer.
                    long endeInTicks = Convert.ToInt64(TimeSpan.TicksPerHour * (double)definitionAlternative.azBis.Value);
                    if (definitionAlternative.azVon != null)
                    {
                        long beginnInTicks = Convert.ToInt64(TimeSpan.TicksPerHour * (double)definitionAlternative.azVon.Value);
                        // Exclusive start, inclusive end, so ranges that share a boundary never
                        // both match.
                        if (tagesarbeitszeitInTicks > beginnInTicks && tagesarbeitszeitInTicks <= endeInTicks)
                        {
                            result = definitionAlternative;
                            break;
                        }
                    }
                    else if (tagesarbeitszeitInTicks <= endeInTicks)
                    {
                        result = definitionAlternative;
                        break;
                    }
                }
                else if (definitionAlternative.azVon != null)
                {
                    // Open-ended stage: any time strictly above the start matches.
                    long beginnInTicks = Convert.ToInt64(TimeSpan.TicksPerHour * (double)definitionAlternative.azVon.Value);
                    if (tagesarbeitszeitInTicks > beginnInTicks)
                    {
                        result = definitionAlternative;
                        break;
                    }
                }
                else
                {
                    // A definition with neither bound matches every work time and ends the search.
                    result = definitionAlternative;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Delegates directly to EinstellungenDB.
        /// </summary>
        public static TimeSpan? GetVonAutomArbeitszeit(DateTime tag, ulong mitarbeiterId)
        {
            return EinstellungenDB.GetVonAutomatArbeitszeit(tag, mitarbeiterId);
        }

        /// <summary>
        /// Builds a default-only settings object for a context type without reading stored values.
        /// Common defaults come from the KontextTyp.Null table, and type-specific defaults are
        /// added on top. For other types the plain base object is returned.
        /// </summary>
        public static GemeinsamenEinstellungen ErmittleStandardEinstellungenDesKontexttyps(KontextTyp kontextTyp)
        {
            GemeinsamenEinstellungen result = new GemeinsamenEinstellungen();
            GemeinsamenEinstellungen gemeinsameEinstellungen = ErmittleGemeinsamenStandardEinstellungen();
            if (kontextTyp.IsGlobal())
            {
                result = new GlobaleEinstellungen(gemeinsameEinstellungen);
                // The helper builds yet another object from the one just created, through the same
                // constructor that takes a common-settings object.
                result = ErmittleStandardEinstellungenGlobal(result);
            }
            else if (kontextTyp.IsAbteilung())
            {
                result = new AbteilungEinstellungen(gemeinsameEinstellungen);
                result = ErmittleStandardEinstellungenAbteilung(result);
            }
            else if (kontextTyp.IsMitarbeiter())
            {
                result = new MitarbeiterEinstellungen(gemeinsameEinstellungen);
                result = ErmittleStandardEinstellungenMitarbeiter(result);
            }

            return result;
        }

        /// <summary>
        /// Common defaults from the KontextTyp.Null table. The account and monthly limits come out
        /// null (empty strings). Verfall is 0, MinusstundenVerrechnen is true,
        /// UeberstundenAuszahlen is false and Ruestzeit is 0.
        /// </summary>
        private static GemeinsamenEinstellungen ErmittleGemeinsamenStandardEinstellungen()
        {
            GemeinsamenEinstellungen result = new GemeinsamenEinstellungen();

            result.UeberstundenkontoMax = ConvertNullable.ToNullableDouble(GetStandardEinstellung(KontextTyp.Null, "UeberstundenKontoMax"));
            result.UeberstundenAuszahlen = Boolean.Parse(GetStandardEinstellung(KontextTyp.Null, "UeberstundenAuszahlen"));
            result.UeberstundenMonatMax = ConvertNullable.ToNullableDouble(GetStandardEinstellung(KontextTyp.Null, "UeberstundenMax"));
            // Double.Parse reads back the "0" produced by (0.0d).ToString() under the same
            // culture.
            result.UeberstundenVerfall = Double.Parse(GetStandardEinstellung(KontextTyp.Null, "UeberstundenVerfall"));
            result.MinusstundenVerrechnen = Boolean.Parse(GetStandardEinstellung(KontextTyp.Null, "MinusstundenVerrechnen"));

            bool butt;
            // The Null table holds the string "null" for UebergeordnetVerwenden, which TryParse
            // rejects, so both switches come out null here.
            if (bool.TryParse(GetStandardEinstellung(KontextTyp.Null, "UebergeordnetVerwenden"), out butt))
            {
                result.SwitchAlgemeinEinstellungen = butt;
                result.SwitchUberstundenEinstellungen = butt;
            }
            else
            {
                result.SwitchAlgemeinEinstellungen = null;
                result.SwitchUberstundenEinstellungen = null;
            }

            result.Ruestzeit = Int32.Parse(GetStandardEinstellung(KontextTyp.Null, "Ruestzeit"));

            return result;
        }

        /// <summary>
        /// Global defaults on top of the common ones. ZeiterfassungAktiv is false, and
        /// ZeiterfassungAktivSeit is null because its default is empty. The wage limits and the
        /// deduction method number come from the Global table.
        /// </summary>
        private static GlobaleEinstellungen ErmittleStandardEinstellungenGlobal(GemeinsamenEinstellungen gemeinsameEinstellungen)
        {
            GlobaleEinstellungen result = new GlobaleEinstellungen(gemeinsameEinstellungen);

            result.ZeiterfassungAktiv = Boolean.Parse(GetStandardEinstellung(KontextTyp.Global, "ZeiterfassungAktiv"));

            if (!string.IsNullOrWhiteSpace(GetStandardEinstellung(KontextTyp.Global, "ZeiterfassungAktivSeit")))
            {
                result.ZeiterfassungAktivSeit = DateTimeOffset.ParseExact(GetStandardEinstellung(KontextTyp.Global, "ZeiterfassungAktivSeit"), "u", CultureInfo.InvariantCulture);
            }
            else
            {
                result.ZeiterfassungAktivSeit = null;
            }

            result.MaximallohnGeringfBeschaeftigung = ConvertNullable.ToNullableDouble(GetStandardEinstellung(KontextTyp.Global, "MaximallohnGeringfBesch"));
            result.Mindestlohn = ConvertNullable.ToNullableDouble(GetStandardEinstellung(KontextTyp.Global, "Mindestlohn"));
            result.BerechnungsverfAutomPausenabzug = ConvertNullable.ToNullableInt(GetStandardEinstellung(KontextTyp.Global, "BerechnungsverfAutomPausenabzug"));

            // The Global table holds "null" for NettozeitAktiviert, which TryParse rejects, so
            // this property ends up null with or without the license.
            if (LicService.IsNettoZeitLizenzAktiviert())
            {
                bool butt;
                if (bool.TryParse(GetStandardEinstellung(KontextTyp.Global, "NettozeitAktiviert"), out butt))
                {
                    result.IstNettoZeitGlobalAktiviert = butt;
                }
                else
                {
                    result.IstNettoZeitGlobalAktiviert = null;
                }
            }
            else
            {
                result.IstNettoZeitGlobalAktiviert = null;
            }


            return result;
        }

        /// <summary>
        /// Department defaults add nothing beyond the common defaults.
        /// </summary>
        private static AbteilungEinstellungen ErmittleStandardEinstellungenAbteilung(GemeinsamenEinstellungen gemeinsameEinstellungen)
        {
            return new AbteilungEinstellungen(gemeinsameEinstellungen);
        }
        /// <summary>
        /// Six employee flags from the Mitarbeiter table: Jugendlicher false, Mutter false,
        /// Sozialversicherungspflicht true, Mindestlohnpflicht true, KeineZeitBuchungen false,
        /// KernArbeitsZeitMailSenden true.
        /// </summary>
        private static MitarbeiterEinstellungen ErmittleStandardEinstellungenMitarbeiter(GemeinsamenEinstellungen gemeinsameEinstellungen)
        {
            MitarbeiterEinstellungen result = new MitarbeiterEinstellungen(gemeinsameEinstellungen);
            result.Jugendlicher = Boolean.Parse(GetStandardEinstellung(KontextTyp.Mitarbeiter, "Jugendlicher"));
            result.Mutter = Boolean.Parse(GetStandardEinstellung(KontextTyp.Mitarbeiter, "Mutter"));
            result.Sozialversicherungspflicht = Boolean.Parse(GetStandardEinstellung(KontextTyp.Mitarbeiter, "Sozialversicherungspflicht"));
            result.Mindestlohnpflicht = Boolean.Parse(GetStandardEinstellung(KontextTyp.Mitarbeiter, "Mindestlohnpflicht"));
            result.KeineZeitBuchungen = Boolean.Parse(GetStandardEinstellung(KontextTyp.Mitarbeiter, "KeineZeitBuchungen"));
            result.KernArbeitszeit_MailSenden = Boolean.Parse(GetStandardEinstellung(KontextTyp.Mitarbeiter, "KernArbeitsZeitMailSenden"));

            return result;
        }

        /// <summary>
        /// Loads the stored key/value map for one context, passing the start of today as the
        /// validity date.
        /// </summary>
        public static StringHashMap GetEinstellungenFuerKontext(ulong kontextId, KontextTyp kontextTyp)
        {
            DateTimeOffset now = DateTimeOffset.Now;
            // Subtracting the time of day gives midnight with the same offset. Example: 14:30 at
            // +01:00 becomes 00:00 at +01:00 on the same day.
            DateTimeOffset gültigkeitVon = now.Add(now.TimeOfDay.Negate());  
            return EinstellungenDB.GetEinstellungenFuerKontext(kontextId, kontextTyp, gültigkeitVon);
        }

        /// <summary>
        /// Hard-coded default strings per context type and key. A key missing from the type's
        /// table, or a type outside the four handled, yields null. Several Abteilung and
        /// Mitarbeiter entries read GlobalCache, so the global settings must already be cached when
        /// those defaults are asked for. Numbers are formatted with the current culture (e.g.
        /// "9,19" under a German culture) and must be parsed with the same culture.
        /// </summary>
        public static String GetStandardEinstellung(KontextTyp kontextTyp, String einstellung)
        {
            String result = null;

            // The Null table supplies the defaults shared by all context types (see
            // ErmittleGemeinsamenStandardEinstellungen).
            if (kontextTyp == KontextTyp.Null)
            {
                if ("UeberstundenKontoMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenVerfall".Equals(einstellung))
                {
                    result = ((0.0d).ToString());
                }
                else if ("MinusstundenVerrechnen".Equals(einstellung))
                {
                    result = ("true");
                }
                else if ("UebergeordnetVerwenden".Equals(einstellung))
                {
                    // The string "null" is deliberately not a bool: TryParse fails on it, and the
                    // caller turns that into a null switch.
                    result = ("null");
                }
                else if ("Ruestzeit".Equals(einstellung))
                {
                    result = ((0).ToString());
                }
                else if ("Kernarbeitszeit1Start".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit1Ende".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit2Start".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit2Ende".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("UeberstundenAuszahlen".Equals(einstellung))
                {
                    result = "false";
                }
            }

            else if (kontextTyp == KontextTyp.Global)
            {
                // Global table: time recording off by default, with no start date.
                if ("ZeiterfassungAktiv".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("ZeiterfassungAktivSeit".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("MaximallohnGeringfBesch".Equals(einstellung))
                {
                    result = ((450.0d).ToString());
                }
                else if ("Mindestlohn".Equals(einstellung))
                {
                    result = ((9.19d).ToString());
                }
                else if ("AktTagImSaldoBeruecksichtigen".Equals(einstellung))
                {
                    result = "true";
                }
                else if ("GleichTageImSaldoBeruecksichtigen".Equals(einstellung))
                {
                    result = "true";
                }
                else if ("UeberstundenKontoMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenVerfall".Equals(einstellung))
                {
                    result = ((0.0d).ToString());
                }
                else if ("MinusstundenVerrechnen".Equals(einstellung))
                {
                    result = ("true");
                }
                else if ("UebergeordnetVerwenden".Equals(einstellung))
                {
                    // With "false" here, the global level resolves its switches to false and never
                    // defers to a parent.
                    result = ("false");
                }
                else if ("Ruestzeit".Equals(einstellung))
                {
                    result = ((0).ToString());
                }
                else if ("Kernarbeitszeit1Start".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit1Ende".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit2Start".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit2Ende".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("BerechnungsverfAutomPausenabzug".Equals(einstellung))
                {
                    // Default number for the automatic pause-deduction calculation method.
                    result = ((1).ToString());
                }
                else if ("ZuschlagAktiv".Equals(einstellung))
                {
                    result = "false";
                }

                else if ("NettozeitAktiviert".Equals(einstellung))
                {
                    // "null" again makes TryParse fail; ErmittleEinstellungen does not read this
                    // default at all.
                    result = ("null");
                }

                else if ("SQLTimeSynchronization".Equals(einstellung))
                {
                    // Read as seconds when ErmittleEinstellungen sets SyncManager.sqlSyncPeriod,
                    // which it does only for values of 15 or more.
                    result = ("30");
                }

                else if ("TimesCalcSynchronization".Equals(einstellung))
                {
                    // Default for TimesCalcSynchronization, read through .Value in
                    // ErmittleEinstellungen, so it must stay a valid integer.
                    result = ("30");
                }
                else if ("ZuschlagAutoUmwandlung".Equals(einstellung))
                {
                    result = "false";
                }
                else if ("ZuschlagMitRuestzeit".Equals(einstellung))
                {
                    result = "true";
                }
                else if ("ZuschlagMitVormonatssaldo".Equals(einstellung))
                {
                    result = "true";
                }
                else if ("PredefinedAbsence".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("DoubleHolidaySurchargeOnWeekend".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("UeberstundenAuszahlen".Equals(einstellung))
                {
                    result = "false";
                }
            }

            else if (kontextTyp == KontextTyp.Abteilung)
            {
                // The Abteilung table mirrors the cached global settings for ZeiterfassungAktiv,
                // ZeiterfassungAktivSeit and PredefinedAbsence; the rest are fixed strings.
                if ("ZeiterfassungAktiv".Equals(einstellung))
                {
                    if (GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktiv)
                    {
                        result = ("true");
                    }
                    else
                    {
                        result = ("false");
                    }
                }
                else if ("ZeiterfassungAktivSeit".Equals(einstellung))
                {
                    if (GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit.HasValue)
                    {
                        // The "u" format converts the DateTimeOffset to UTC and ends in "Z";
                        // ErmittleEinstellungen parses it back with the same pattern.
                        result = (GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit.Value.ToString("u"));
                    }
                    else
                    {
                        result = (string.Empty);
                    }
                }
                else if ("UeberstundenKontoMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenVerfall".Equals(einstellung))
                {
                    result = ((0.0d).ToString());
                }
                else if ("MinusstundenVerrechnen".Equals(einstellung))
                {
                    result = ("true");
                }
                else if ("UebergeordnetVerwenden".Equals(einstellung))
                {
                    result = ("null");
                }
                else if ("Ruestzeit".Equals(einstellung))
                {
                    result = ((0).ToString());
                }
                else if ("Kernarbeitszeit1Start".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit1Ende".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit2Start".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("Kernarbeitszeit2Ende".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitVon_MO".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitBis_MO".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitVon_DI".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitBis_DI".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitVon_MI".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitBis_MI".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitVon_DO".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitBis_DO".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitVon_FR".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitBis_FR".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitVon_SA".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitBis_SA".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitVon_SO".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("NettozeitBis_SO".Equals(einstellung))
                {
                    result = string.Empty;
                }
                else if ("PredefinedAbsence".Equals(einstellung))
                {
                    // Mirrors the global flag, so a department inherits the global
                    // PredefinedAbsence unless it stores its own.
                    if (GlobalCache.Instance.GlobaleEinstellungen.PredefinedAbsence)
                    {
                        result = ("true");
                    }
                    else
                    {
                        result = ("false");
                    }
                }
                else if ("UeberstundenAuszahlen".Equals(einstellung))
                {
                    result = "false";
                }
            }

            else if (kontextTyp == KontextTyp.Mitarbeiter)
            {
                // Mitarbeiter default for ZeiterfassungAktiv is "false".
                if ("ZeiterfassungAktiv".Equals(einstellung))
                {
                    try
                    {
                        if (GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktiv)
                        {
                            result = ("false");
                        }
                        else
                        {
                            result = ("false");
                        }
                    }
                    catch
                    {
                        result = ("false");
                    }
                }
                else if ("ZeiterfassungAktivSeit".Equals(einstellung))
                {
                    // Same mirroring of the global start date as for departments.
                    if (GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit.HasValue)
                    {
                        result = (GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit.Value.ToString("u"));
                    }
                    else
                    {
                        result = (string.Empty);
                    }
                }
                else if ("UeberstundenKontoMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenMax".Equals(einstellung))
                {
                    result = (string.Empty);
                }
                else if ("UeberstundenVerfall".Equals(einstellung))
                {
                    result = ((0.0d).ToString());
                }
                else if ("MinusstundenVerrechnen".Equals(einstellung))
                {
                    result = ("true");
                }
                else if ("UebergeordnetVerwenden".Equals(einstellung))
                {
                    result = ("null");
                }
                else if ("Jugendlicher".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("Mutter".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("Ruestzeit".Equals(einstellung))
                {
                    result = ((0).ToString());
                }
                else if ("Sozialversicherungspflicht".Equals(einstellung))
                {
                    result = ("true");
                }
                else if ("Mindestlohnpflicht".Equals(einstellung))
                {
                    result = ("true");
                }
                else if ("LetzteNachtpruefung".Equals(einstellung))
                {
                    // Gives "0001-01-01 00:00:00Z", which ErmittleEinstellungen parses as the
                    // default LetzteNachtpruefung.
                    DateTimeOffset firstValue = DateTimeOffset.MinValue;
                    result = (firstValue.ToString("u"));
                }
                else if ("Kleinstarbeitnehmer".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("NettozeitAktiv".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("KeineZeitBuchungen".Equals(einstellung))
                {
                    result = ("false");
                }
                else if ("KernArbeitsZeitMailSenden".Equals(einstellung))
                {
                    result = ("true");
                }
                else if ("PredefinedAbsence".Equals(einstellung))
                {
                    // Mirrors the global PredefinedAbsence, as in the Abteilung table.
                    if (GlobalCache.Instance.GlobaleEinstellungen.PredefinedAbsence)
                    {
                        result = ("true");
                    }
                    else
                    {
                        result = ("false");
                    }
                }
                else if ("UeberstundenAuszahlen".Equals(einstellung))
                {
                    result = "false";
                }
            }
            return result;
        }

        /// <summary>
        /// Stores the end of the given calendar day, 23:59:59.999, in the offset of Zeitpunkt, not
        /// the exact moment passed in.
        /// </summary>
        public static bool LetzteNachtpruefungSpeichern(ulong MitarbeiterId, DateTimeOffset Zeitpunkt)
        {
            DateTimeOffset Tagesende = new DateTimeOffset(Zeitpunkt.Year, Zeitpunkt.Month, Zeitpunkt.Day, 23, 59, 59, 999, Zeitpunkt.Offset);
            return EinstellungenDB.MitarbeiterEinstellungLetzteNachtpruefungSpeichern(MitarbeiterId, Tagesende);
        }

        /// <summary>
        /// Unlike the night check, the exact moment is stored.
        /// </summary>
        public static bool LetzteTagpruefungSpeichern(ulong MitarbeiterId, DateTimeOffset Zeitpunkt)
        {
            return EinstellungenDB.MitarbeiterEinstellungLetzteTagpruefungSpeichern(MitarbeiterId, Zeitpunkt);
        }

        /// <summary>
        /// Reads the stored night-check moment through EinstellungenDB.
        /// </summary>
        public static DateTimeOffset GetLetzteNachtpruefungFuerMitarbeiter(ulong MitarbeiterId)
        {
            return EinstellungenDB.GetMitarbeiterEinstellungLetzteNachtpruefung(MitarbeiterId);
        }

        /// <summary>
        /// Reads the stored day-check moment through EinstellungenDB.
        /// </summary>
        public static DateTimeOffset GetLetzteTagpruefungFuerMitarbeiter(ulong MitarbeiterId)
        {
            return EinstellungenDB.GetMitarbeiterEinstellungLetzteTagpruefung(MitarbeiterId);
        }

        // The four above for a time-recording user's ID (Data.User.ID).
        public static bool LetzteNachtpruefungSpeichern(long MitarbeiterId, DateTimeOffset Zeitpunkt)
        {
            // In an unchecked context, a negative long wraps to a large ulong (−1 becomes
            // 18446744073709551615) rather than failing.
            return LetzteNachtpruefungSpeichern((ulong)MitarbeiterId, Zeitpunkt);
        }

        public static bool LetzteTagpruefungSpeichern(long MitarbeiterId, DateTimeOffset Zeitpunkt)
        {
            // Same cast to ulong as the overload above, then the ulong version runs.
            return LetzteTagpruefungSpeichern((ulong)MitarbeiterId, Zeitpunkt);
        }

        public static DateTimeOffset GetLetzteNachtpruefungFuerMitarbeiter(long MitarbeiterId)
        {
            // Same cast, then the ulong night-check getter.
            return GetLetzteNachtpruefungFuerMitarbeiter((ulong)MitarbeiterId);
        }

        public static DateTimeOffset GetLetzteTagpruefungFuerMitarbeiter(long MitarbeiterId)
        {
            // Same cast, then the ulong day-check getter.
            return GetLetzteTagpruefungFuerMitarbeiter((ulong)MitarbeiterId);
        }

        /// <summary>
        /// Definition lists per context, read through EinstellungenDB without the caching and date
        /// filtering that GetPausenDefinitionOfMitarbeiter applies.
        /// </summary>
        public static List<PausenabzugDefinition> ErmittleEinstellungAutoPausenabzuegeStandard(ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenDB.ErmittleEinstellungAutoPausenabzuegeStandard(kontextId, kontextTyp);
        }

        /// <summary>
        /// Counterpart for the Jugendliche definitions, also without caching.
        /// </summary>
        public static List<PausenabzugDefinition> ErmittleEinstellungAutoPausenabzuegeJugendlichen(ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenDB.ErmittleEinstellungAutoPausenabzuegeJugendlichen(kontextId, kontextTyp);
        }

        /// <summary>
        /// Short-pause definitions are not tied to a context.
        /// </summary>
        public static List<PausenabzugDefinition> ErmittleEinstellungKurzPausen()
        {
            return EinstellungenDB.ErmittleEinstellungKurzPausen();
        }

        /// <summary>
        /// Writes definitions only. Entries already held in DBCache.PauseDefinitioCache are not
        /// removed here.
        /// </summary>
        public static Boolean EinstellungAutoPausenabzuegeStandardSpeichern(List<PausenabzugDefinition> paDefinitionen, ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenDB.EinstellungAutoPausenabzuegeStandardSpeichern(paDefinitionen, kontextId, kontextTyp);
        }

        /// <summary>
        /// Counterpart for the Jugendliche definitions, same handling.
        /// </summary>
        public static bool EinstellungAutoPausenabzuegeJugendlicheSpeichern(List<PausenabzugDefinition> paDefinitionen, ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenDB.EinstellungAutoPausenabzuegeJugendlicheSpeichern(paDefinitionen, kontextId, kontextTyp);
        }

        public static Boolean EinstellungKurzPausenSpeichern(List<PausenabzugDefinition> paDefinitionen)
        {
            // The short-pause cache is cleared before the save and whether or not the save
            // succeeds.
            SingletonBusinessFacade.Instance.DeleteKurzPausenCache();
            return EinstellungenDB.EinstellungKurzPausenSpeichern(paDefinitionen);
        }

        /// <summary>
        /// Returns the list as an ObservableCollection from EinstellungenDB.
        /// </summary>
        public static ObservableCollection<AutoWorktimeDefinition> ErmittleEinstellungAutoArbeitszeiten(ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenDB.ErmittleEinstellungAutoArbeitszeiten(kontextId, kontextTyp);
        }

        /// <summary>
        /// internal: reachable only from within this assembly.
        /// </summary>
        internal static Boolean EinstellungAutoArbeitszeitenSpeichern(List<AutoWorktimeDefinition> awDefinitionen, ulong kontextId, KontextTyp kontextTyp)
        {
            return EinstellungenDB.EinstellungAutoArbeitszeitenSpeichern(awDefinitionen, kontextId, kontextTyp);
        }

        /// <summary>
        /// Served from GlobalCache; storage is not read here.
        /// </summary>
        public static GlobaleEinstellungen ErmittleGlobaleEinstellungen()
        {
            return GlobalCache.Instance.GlobaleEinstellungen;
        }


        /// <summary>
        /// Administration view: only this employee's own stored values and defaults, with no parent
        /// or global merge.
        /// </summary>
        public static MitarbeiterEinstellungen ErmittleMitarbeiterEinstellungenFuerAdministrierung(ulong kontextid)
        {
            return (MitarbeiterEinstellungen)EinstellungenService.ErmittleEinstellungen(kontextid, KontextTyp.Mitarbeiter, true);
        }

        /// <summary>
        /// Effective view: fuerVerwaltung false, so parent and global values are merged according
        /// to the switches.
        /// </summary>
        public static MitarbeiterEinstellungen ErmittleMitarbeiterEinstellungen(ulong kontextid)
        {
            return (MitarbeiterEinstellungen)EinstellungenService.ErmittleEinstellungen(kontextid, KontextTyp.Mitarbeiter, false);
        }


        #region Urlaubsmanager
        /// <summary>
        /// Read by ErmittleEinstellungen for the leader and assistant permission flags, where
        /// anything other than "0" counts as enabled.
        /// </summary>
        public static String GetGlobalParameter(string parametar)
        {
            return UrlaubsmanagerDB.GetGlobalParameter(parametar);
        }

        /// <summary>
        /// Writes through UrlaubsmanagerDB; the cached global settings are not updated here.
        /// </summary>
        public static bool SetGlobalParameter(string key, string value)
        {
            return UrlaubsmanagerDB.SetGlobalParameter(key, value);
        }
        #endregion


    }
}
