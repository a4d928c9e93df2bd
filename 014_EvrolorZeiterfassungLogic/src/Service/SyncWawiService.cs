/*
 * Synchronizes customers, articles and time bookings between this application's database and the
 * Wawi database through WawiSyncDB, and collects counts and item lists in a WawiSyncInfo. SyncWawi
 * runs four steps in a fixed order: customers, articles, rebuilding the billing table from
 * timestamps, and the two-way exchange of billing bookings. The customer and article steps catch
 * their own exceptions, so the later steps still run after they fail. An exception in either
 * booking step skips the rest, and the outer catch logs it. In every case the partly filled info
 * object is returned.
 */
using System;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.WawiSync;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Database.SyncWawi;
using EvroLor.Utils.Data.BL;
using System.Linq;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class SyncWawiService
    {
        /// <summary>
        /// Never throws for failures inside the steps; the caller must judge success from the
        /// counts and lists in the returned object.
        /// </summary>
        public static WawiSyncInfo SyncWawi(string wawiConnectionString)
        {
            var syncInfo = new WawiSyncInfo();

            try
            {
                SyncKunden(wawiConnectionString, syncInfo);

                SyncArtikel(wawiConnectionString, syncInfo);

                SyncZeitbuchungenAbrechnung(syncInfo);

                SyncZeitbuchungenExport(wawiConnectionString, syncInfo);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "SyncWawi");
            }

            return syncInfo;
        }

        /// <summary>
        /// Works in two directions: it first exports billing bookings not yet exported to Wawi, and
        /// then reads back the bookings Wawi lists as exported and applies them locally.
        /// </summary>
        private static void SyncZeitbuchungenExport(string wawiConnectionString, WawiSyncInfo syncInfo)
        {
            var zeitbuchungenVonWawINichtAbgezogen = WawiSyncDB.ErmittleNichtExportierteZeitbuchungenAbrechnung();

            // Each booking gets the project name and the employee's full name before sending. A
            // missing project or employee would throw here and abort the export.
            foreach (var zeitbuchung in zeitbuchungenVonWawINichtAbgezogen)
            {
                var projekt = ProjektService.ErmittleProjekt(zeitbuchung.projektId);
                zeitbuchung.projekt = projekt.Bezeichnung;

                var mitarbeiter = MitarbeiterDB.GetMitarbeiter(zeitbuchung.mitarbeiterId);
                zeitbuchung.mitarbeiter = mitarbeiter.FullName;
            }

            var zeitbuchungenNeuMarkiert = 0;
            var zeitbuchungenExportiert = 0;
            // The export runs only for a non-empty list and counts only when the Wawi write
            // succeeds. Marking the bookings as exported is counted separately, so 5 exported
            // bookings with a failed marking give 5 exported and 0 marked.
            if (zeitbuchungenVonWawINichtAbgezogen.Count > 0 && WawiSyncDB.ZeitbuchungenSyncZEWawi(wawiConnectionString, zeitbuchungenVonWawINichtAbgezogen))
            {
                zeitbuchungenExportiert = zeitbuchungenVonWawINichtAbgezogen.Count;
                if (WawiSyncDB.UpdateZeitbuchungenAbrechnungExportiert(zeitbuchungenVonWawINichtAbgezogen))
                    zeitbuchungenNeuMarkiert = zeitbuchungenVonWawINichtAbgezogen.Count;
            }
            syncInfo.AnzahlZeitbuchungenExportiert = zeitbuchungenExportiert;
            syncInfo.AnzahlZeitbuchungenAlsExportiertMarkiert = zeitbuchungenNeuMarkiert;

            var zeitbuchungenSynchronisiert = 0;
            var zeitbuchungenWawiAktualisiert = 0;
            // The reverse direction: bookings Wawi returns are applied locally first, and only
            // then flagged as synchronized in Wawi. The two counts again show which of the two
            // writes succeeded.
            var zeitbuchungenVonWawIabgezogen = WawiSyncDB.ErmittleAlleExportiertenZeitbuchungen(wawiConnectionString);
            if (WawiSyncDB.ZeitbuchungenSyncWawiZE(zeitbuchungenVonWawIabgezogen))
            {
                zeitbuchungenSynchronisiert = zeitbuchungenVonWawIabgezogen.Count;
                if (WawiSyncDB.UpdateZeitbuchungenAbgerechnetSynchronisiert(wawiConnectionString, zeitbuchungenVonWawIabgezogen))
                {
                    zeitbuchungenWawiAktualisiert = zeitbuchungenVonWawIabgezogen.Count;
                }
            }
            syncInfo.AnzahlAbgerechnetSynchronisiert = zeitbuchungenSynchronisiert;
            syncInfo.AnzahlAbgerechnetAlsSynchronisiertMarkiert = zeitbuchungenWawiAktualisiert;
        }

        /// <summary>
        /// For each employee, rebuilds the billing table from the bookings derived from timestamps.
        /// Rows are matched on the pair vonId/bisId against the not-yet-billed billing rows.
        /// Matches are updated, derived bookings without a match are inserted, and billing rows
        /// without a match are deactivated. For derived pairs (1,2),(3,4) and billing rows
        /// (3,4),(5,6), this inserts (1,2), updates (3,4), deactivates (5,6) and adds 2 to the
        /// total.
        /// </summary>
        private static void SyncZeitbuchungenAbrechnung(WawiSyncInfo syncInfo)
        {
            var alleMitarbeiter = MitarbeiterService.ErmittleMitarbeiter();
            // These counters add up the results over all employees and are written to syncInfo
            // after the loop.
            ulong allZeitbuchungenAnzahl = 0;
            ulong zeitbuchung4AbrechnungNeuAnzahl = 0;
            ulong zeitbuchung4AbrechnungUpdateAnzahl = 0;
            ulong zeitbuchung4AbrechnungLoeschenAnzahl = 0;

            foreach (var mitarbeiter in alleMitarbeiter)
            {
                var zeitbuchungenAZEbase = ErmittleAlleZeitbuchungenDesMitarbeiters(mitarbeiter);
                allZeitbuchungenAnzahl += (ulong)zeitbuchungenAZEbase.Count();

                var aktuelleZeitbuchungenAbrechnung = ErmittleNichtAbgerechneteZeitbuchungenAbrechnungFuerMitarbeiter(mitarbeiter.ID);

                var zeitbuchung4AbrechnungNeu = new List<Zeitbuchung>();
                var zeitbuchung4AbrechnungUpdate = new List<Zeitbuchung>();
                var zeitbuchung4AbrechnungLoeschen = new List<Zeitbuchung>();

                foreach (var zeitbuchungsrecord in zeitbuchungenAZEbase)
                {
                    var istInDerAbrechnungsDB = false;
                    // Matching is a nested linear scan, so the cost grows with derived bookings
                    // times billing rows per employee.
                    foreach (var abgerechneteZeitbuchung in aktuelleZeitbuchungenAbrechnung)
                    {
                        if (zeitbuchungsrecord.vonId == abgerechneteZeitbuchung.vonId && zeitbuchungsrecord.bisId == abgerechneteZeitbuchung.bisId)
                        {
                            zeitbuchung4AbrechnungUpdate.Add(zeitbuchungsrecord);
                            istInDerAbrechnungsDB = true;
                            break;
                        }
                    }
                    if (!istInDerAbrechnungsDB)
                    {
                        zeitbuchung4AbrechnungNeu.Add(zeitbuchungsrecord);
                    }
                }

                // The flag below is set when a matching derived booking exists. Only billing rows
                // with no match end up in the deactivation list.
                foreach (var abgerechneteZeitbuchung in aktuelleZeitbuchungenAbrechnung)
                {
                    var sollGeloeschtWerden = false;
                    foreach (var zeitbuchungsrecord in zeitbuchungenAZEbase)
                    {
                        if (zeitbuchungsrecord.vonId == abgerechneteZeitbuchung.vonId && zeitbuchungsrecord.bisId == abgerechneteZeitbuchung.bisId)
                        {
                            sollGeloeschtWerden = true;
                            break;
                        }
                    }

                    if (!sollGeloeschtWerden)
                    {
                        zeitbuchung4AbrechnungLoeschen.Add(abgerechneteZeitbuchung);
                    }
                }

                // Each count grows only when its list is non-empty and the database call returns
                // true. A failed call leaves its count unchanged and does not stop the other
                // calls.
                if (zeitbuchung4AbrechnungNeu.Count > 0 && WawiSyncDB.InsertZeitbuchungenAbrechnung(zeitbuchung4AbrechnungNeu))
                {
                    zeitbuchung4AbrechnungNeuAnzahl += (ulong)zeitbuchung4AbrechnungNeu.Count;
                }

                if (zeitbuchung4AbrechnungUpdate.Count > 0 && WawiSyncDB.UpdateZeitbuchungenAbrechnung(zeitbuchung4AbrechnungUpdate))
                {
                    zeitbuchung4AbrechnungUpdateAnzahl += (ulong)zeitbuchung4AbrechnungUpdate.Count();
                }

                if (zeitbuchung4AbrechnungLoeschen.Count > 0 && WawiSyncDB.DeaktivierenZeitbuchungenAbrechnung(zeitbuchung4AbrechnungLoeschen))
                {
                    zeitbuchung4AbrechnungLoeschenAnzahl += (ulong)zeitbuchung4AbrechnungLoeschen.Count();
                }
            }
            syncInfo.GesamtanzahlZeitbuchungen4Abrechnung = allZeitbuchungenAnzahl;
            syncInfo.Zeitbuchungen4AbrechnungNeu = zeitbuchung4AbrechnungNeuAnzahl;
            syncInfo.Zeitbuchungen4AbrechnungAktualisieren = zeitbuchung4AbrechnungUpdateAnzahl;
            syncInfo.Zeitbuchungen4AbrechnungLoeschen = zeitbuchung4AbrechnungLoeschenAnzahl;
        }

        /// <summary>
        /// Matches the Wawi articles relevant here against the local articles by WawiID. Found
        /// articles are updated with the Wawi data, new ones are inserted, and enabled local
        /// articles missing in Wawi are deactivated.
        /// </summary>
        private static void SyncArtikel(string wawiConnectionString, WawiSyncInfo syncInfo)
        {
            try
            {
                var ppRelevanteArtikel = WawiSyncDB.GetPPRelevanteArtikel(wawiConnectionString);
                // This is set before any write, so the list of exportable articles is reported
                // even if a later call throws.
                syncInfo.ArtikelWawiExportierbar = ppRelevanteArtikel;
                var zeArtikel = WawiSyncDB.GetArtikel();

                var artikelNeuImportieren = new List<Artikel>();
                var artikelAktualisieren = new List<Artikel>();
                var artikelDeaktivieren = new List<Artikel>();

                foreach (var artikel in ppRelevanteArtikel)
                {
                    var artikelGefunden = false;
                    foreach (var zeArtikelItem in zeArtikel)
                    {
                        if (artikel.WawiID == zeArtikelItem.WawiID)
                        {
                            artikelAktualisieren.Add(artikel);
                            artikelGefunden = true;
                            break;
                        }
                    }
                    if (!artikelGefunden)
                    {
                        artikelNeuImportieren.Add(artikel);
                    }
                }

                foreach (var artikel in zeArtikel)
                {
                    var sollDeaktiviertWerden = true;
                    foreach (var artikelItem in ppRelevanteArtikel)
                    {
                        if (artikelItem.WawiID == artikel.WawiID)
                        {
                            sollDeaktiviertWerden = false;
                            break;
                        }
                    }

                    // Articles that are already disabled are not deactivated again.
                    if (sollDeaktiviertWerden && artikel.IsEnabled)
                    {
                        artikelDeaktivieren.Add(artikel);
                    }
                }

                // Each result list is reported only when its database call returns true; otherwise
                // an empty list is stored.
                var countNew = WawiSyncDB.InsertArtikel(artikelNeuImportieren);
                var countUpdated = WawiSyncDB.UpdateArtikel(artikelAktualisieren);
                var countDeactivated = WawiSyncDB.DeaktivierenArtikel(artikelDeaktivieren);
                syncInfo.ArtikelWawiNeuExportiert = countNew ? artikelNeuImportieren : new List<Artikel>();
                syncInfo.ArtikelWawiAktualisiert = countUpdated ? artikelAktualisieren : new List<Artikel>();
                syncInfo.ArtikelWawiDeaktiviert = countDeactivated ? artikelDeaktivieren : new List<Artikel>();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "SyncArtikel");
            }
        }

        /// <summary>
        /// Compares customers the same way as articles, by WawiID. Only customers still marked
        /// Aktiv are deactivated.
        /// </summary>
        private static void SyncKunden(string wawiConnectionString, WawiSyncInfo syncInfo)
        {
            try
            {
                var ppRelevanteKunden = WawiSyncDB.GetPPRelevanteKunden(wawiConnectionString);
                var zeKunden = WawiSyncDB.GetKunden();

                var neuExportieren = new List<Kunde>();
                var aktualisieren = new List<Kunde>();
                var deaktivieren = new List<Kunde>();
                foreach (var kunde in ppRelevanteKunden)
                {
                    var kundeGefunden = false;
                    foreach (var item in zeKunden)
                    {
                        if (kunde.WawiID == item.WawiID)
                        {
                            aktualisieren.Add(kunde);
                            kundeGefunden = true;
                            break;
                        }
                    }

                    if (!kundeGefunden)
                    {
                        neuExportieren.Add(kunde);
                    }
                }

                foreach (var kunde in zeKunden)
                {
                    var sollDeaktiviertWerden = true;
                    foreach (var item in ppRelevanteKunden)
                    {
                        if (item.WawiID == kunde.WawiID)
                        {
                            sollDeaktiviertWerden = false;
                            break;
                        }
                    }

                    if (sollDeaktiviertWerden && kunde.Aktiv)
                    {
                        deaktivieren.Add(kunde);
                    }
                }

                // The return values of these writes are not checked. All customer fields of
                // syncInfo are set only after all three calls, so an exception leaves every one of
                // them unset.
                WawiSyncDB.InsertKunden(neuExportieren);
                WawiSyncDB.UpdateKunden(aktualisieren);
                WawiSyncDB.DeaktivierenKunden(deaktivieren);
                syncInfo.KundenWawiExportierbar = ppRelevanteKunden;
                syncInfo.KundenWawiNeuExportiert = neuExportieren;
                syncInfo.KundenWawiAktualisiert = aktualisieren;
                syncInfo.KundenWawiDeaktiviert = deaktivieren;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "SyncKunden");
            }
        }

        /// <summary>
        /// Public access to the not-yet-billed billing rows of one employee, used by the billing
        /// rebuild.
        /// </summary>
        public static List<Zeitbuchung> ErmittleNichtAbgerechneteZeitbuchungenAbrechnungFuerMitarbeiter(ulong mitarbeiterId)
        {
            return WawiSyncDB.ErmittleNichtAbgerechneteZeitbuchungenAbrechnungFuerMitarbeiter(mitarbeiterId);
        }

        /// <summary>
        /// Builds the employee's bookings from the timestamps that carry a customer. The helper
        /// fills the passed list by ref, and a fresh list is returned on each call.
        /// </summary>
        private static List<Zeitbuchung> ErmittleAlleZeitbuchungenDesMitarbeiters(Mitarbeiter ma)
        {
            var zeitbuchungen = new List<Zeitbuchung>();
            var zeitstempelDesMitarbeiters = WawiSyncDB.ErmittleAlleZeitstempelDesMitarbeitersMitKunde(ma.ID);
            ZeitstempelService.ErmittleZeitbuchungenAusZeitstempeln(ref zeitbuchungen, zeitstempelDesMitarbeiters, ma.ID);

            return zeitbuchungen;
        }
    }
}
