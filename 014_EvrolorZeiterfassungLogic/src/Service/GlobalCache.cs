/*
 * Holds one lazily built, process-wide cache of time-recording settings and session data, reached
 * through Instance. The first access loads the global settings and derives the activation flag and
 * activation date from them. Zuschlag settings, user authorisations and short-break rules load on
 * their first read. The CacheUpdate methods drop cached department, employee or global settings so
 * that the next read loads them again. ResetZEGlobalCache throws the whole cache away. Only the
 * department dictionary is guarded by a lock in this class.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Logic.Service;
using EvroLor.UserManagement;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Database;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using Evrolor.Common.Core;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class GlobalCache
    {

        /// <summary>
        /// Set back to null by ResetZEGlobalCache, so the next Instance access builds and loads a
        /// fresh cache; callers that still hold the old object keep using it.
        /// </summary>
        private static volatile GlobalCache instance;
        private static object syncRoot = new Object();
        public Dictionary<ulong, AbteilungEinstellungen> EinstellungenDerAbteilung { get; set; } = new Dictionary<ulong, AbteilungEinstellungen> { };
        public Dictionary<ulong, MitarbeiterEinstellungen> EinstellungenDesMitarbeiters { get; set; } = new Dictionary<ulong, MitarbeiterEinstellungen> { };
        public List<ZeitTyp> ZeitTyps { get; set; } = new List<ZeitTyp> { };
        /// <summary>
        /// Locked by CacheUpdate_Unit and CacheUpdate_Globale around changes to
        /// EinstellungenDerAbteilung; the employee dictionary is changed without it.
        /// </summary>
        public object EinstellungenDerAbteilung_lock = new object();
        public EvroLor.Utils.AppSoftwareTyp sourceSoftwareTyp;
        public EvroLor.Utils.AppGeretTyp sourceGeretTyp;
        public string deviceName = "";
        public string sourceIp = "";
        public string clientVersion = "";
        public string serverVersion = "";
        public List<ZeiterfassungZeitstempel> TempZeitstempelCache = new List<ZeiterfassungZeitstempel> { };
        public DateTimeOffset? TempZeitstempel;
        private GlobalCache() { }

        public static GlobalCache Instance
        {
            get
            {

                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        // The new object is kept in a local until LoadNachInstance has finished,
                        // so a thread that passes the outer null check finds either null or a
                        // fully loaded cache.
                        if (instance == null) { var neu = new GlobalCache(); neu.LoadNachInstance(); instance = neu; }

                    }
                }


                return instance;
            }

        }
        /// <summary>
        /// Writes to this object, before it is published through the static instance field.
        /// </summary>
        private void LoadNachInstance()
        {
            this.globaleEinstellungen = (GlobaleEinstellungen)EinstellungenService
                .ErmittleEinstellungen(0, KontextTyp.Global);


            var zeAktiv = this.GlobaleEinstellungen.ZeiterfassungAktiv;
            DateTimeOffset? zeAktivierung = this.GlobaleEinstellungen.ZeiterfassungAktivSeit;
            // Fallback for a missing ZeiterfassungAktivSeit: a null date gives the time of this
            // load as the activation date.
            var zeAktivierungTemp = DateTimeOffset.Now;

            if (zeAktivierung != null)
            {
                zeAktivierungTemp = (DateTimeOffset)zeAktivierung;
            }

            // zeAktiv and zeAktivierung are computed only here; CacheUpdate_Globale does not
            // recompute them.
            this.zeAktiv = zeAktiv;
            this.zeAktivierung = zeAktivierungTemp;
        }

        public bool zeAktiv { get; set; }

        public DateTimeOffset zeAktivierung { get; set; }

        public List<Abteilung> AlleAbteilungen { get; set; }
        private GlobaleEinstellungen globaleEinstellungen;
        public GlobaleEinstellungen GlobaleEinstellungen
        {
            get
            {
                // Reloads the global settings for context 0 and KontextTyp.Global when the field
                // is null, which is the case after CacheUpdate_Globale sets the property to null.
                if (globaleEinstellungen == null) { instance.globaleEinstellungen = (GlobaleEinstellungen)EinstellungenService.ErmittleEinstellungen(0, KontextTyp.Global); }
                return globaleEinstellungen;
            }
            set
            {
                globaleEinstellungen = value;
            }
        }
        private ZuschlagEinstellungen zuschlagEinstellungen;
        public ZuschlagEinstellungen ZuschlagEinstellungen
        {
            get
            {
                // Read from the database on first access and then cached until the setter puts
                // null back.
                if (zuschlagEinstellungen == null)
                {
                    instance.zuschlagEinstellungen = ZuschlagService.GetZuschlagEinstellungenAusDB();
                }
                return zuschlagEinstellungen;
            }
            set
            {
                zuschlagEinstellungen = value;
            }
        }
        /// <summary>
        /// Does not clear the old object's caches; it only makes the next Instance call build a new
        /// one.
        /// </summary>
        public static void ResetZEGlobalCache()
        {
            instance = null;
        }

        public Evrolor.Zeiterfassung.Data.LoginInfo loginInfo { get; set; }
        private List<AuthorisationVM> zEUserAuthorisation;
        public List<AuthorisationVM> ZEUserAuthorisation
        {
            get
            {
                // Loaded once for the user who is logged in at first access; this class has no
                // method that clears it, so it stays as loaded until ResetZEGlobalCache replaces
                // the whole instance.
                if (zEUserAuthorisation == null)
                {
                    var userId = SingletonBusinessFacade.Instance.UM4Manager.LoggedUser.ID;
                    zEUserAuthorisation = SingletonBusinessFacade.Instance.GetUserAuthorisationExtra(userId);
                }
                return zEUserAuthorisation;
            }
        }

        private KurzPausen _kurzPausen;
        public KurzPausen kurzPausen
        {
            get
            {
                // Built from the short-break settings on first read; DeleteKurzPausenCache sets it
                // back to null so the next read builds it again.
                if (_kurzPausen == null)
                    _kurzPausen = new KurzPausen(EinstellungenService.ErmittleEinstellungKurzPausen());
                return _kurzPausen;
            }
        }
        public void DeleteKurzPausenCache()
        {
            _kurzPausen = null;
        }
        public void CacheUpdate_Mitarbeiter(UInt64 userId)
        {

            // Drops the cached settings of one employee; an ID that is not cached leaves the
            // dictionary unchanged.
            if (EinstellungenDesMitarbeiters.ContainsKey(userId)) EinstellungenDesMitarbeiters.Remove(userId);

        }
        public void CacheUpdate_Unit(int unitId)
        {


            // The unit ID is cast to the dictionary key, so unit 5 removes key 5UL. Every
            // employee's entry is then dropped, not only this unit's, and AlleAbteilungen becomes
            // null.
            lock (GlobalCache.Instance.EinstellungenDerAbteilung_lock)
            {
                if (EinstellungenDerAbteilung.ContainsKey((UInt64)unitId)) EinstellungenDerAbteilung.Remove((UInt64)unitId);
            }

            EinstellungenDesMitarbeiters.Clear();
            AlleAbteilungen = null;
        }
        public void CacheUpdate_Globale()
        {
            // Setting the property to null makes the next GlobaleEinstellungen read load again;
            // all department and employee settings are dropped as well.
            GlobaleEinstellungen = null;
            lock (GlobalCache.Instance.EinstellungenDerAbteilung_lock)
            {
                EinstellungenDerAbteilung.Clear();
            }

            EinstellungenDesMitarbeiters.Clear();
        }
    }
}
