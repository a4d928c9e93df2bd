/*
 * Runs as a scheduled Quartz job that synchronises time-tracking data with the Wawi database
 * through SingletonBusinessFacade.SyncWawi, but only when a Wawi connection string is configured.
 * The sync returns a WawiSyncInfo whose collections and counters are then written to the debug log
 * per area: customers, articles, bookings for billing and bookings synced in each direction. Any
 * exception is logged and swallowed.
 */
using System;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Net.Mail;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Common.Logging;
using Quartz;

namespace Zeiterfassung.SyncService.Jobs
{
    public class WawiSynchronisation : AbstractMessageHandler
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        
        public override void Execute(IJobExecutionContext context)
        {
            Log.Debug("WawiSynchronisation ...");

            try
            {
                //***Sync ZE->WaWi:
                String wawiConnectionString = Zeiterfassung.SyncServiceConfig.Settings.Instance.WawiConnectionString;

                // A null or empty connection string skips the sync; a whitespace-only string is
                // not caught here and is passed on.
                if (wawiConnectionString != null && wawiConnectionString.Length > 0)
                {
                    WawiSync(wawiConnectionString);
                }
                else
                {
                    Log.Debug("WawiSynchronisation wurde nicht ausgeführt, weil keine gültige Wawi Datenbank-Verbindung konfiguriert wurde.");
                }
            
                // Logged on both paths, including when the sync was skipped above.
                Log.Debug("WawiSynchronisation executed.");
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, and the job returns normally to the
                // scheduler.
                Log.Error("WawiSynchronisation failed.");
                Log.Error("Error: " + ex.Message);
            }
        }

        /// <summary>
        /// All synchronisation work happens in the single SyncWawi call; the rest of the method
        /// only reports the result.
        /// </summary>
        private void WawiSync(string wawiConnectionString)
        {
            //***Sync ZE->WaWi:

            Evrolor.Zeiterfassung.Data.WawiSync.WawiSyncInfo wawiSyncInfo = SingletonBusinessFacade.Instance.SyncWawi(wawiConnectionString);

            //***Ausgabe im log-file:

            Log.Debug("Kunden:");
            // Customer and article figures are collection sizes read through Count, while the
            // booking figures further down are plain numeric fields.
            Log.Debug(wawiSyncInfo.KundenWawiExportierbar.Count + " exportierbar im WaWi vorgefunden.");
            Log.Debug(wawiSyncInfo.KundenWawiAktualisiert.Count + " aktualisiert.");
            Log.Debug(wawiSyncInfo.KundenWawiNeuExportiert.Count + " neu immportiert.");
            Log.Debug(wawiSyncInfo.KundenWawiDeaktiviert.Count + " deaktiviert.");
            
            Log.Debug("Artikel:");
            Log.Debug(wawiSyncInfo.ArtikelWawiExportierbar.Count + " exportierbar im WaWi vorgefunden.");
            Log.Debug(wawiSyncInfo.ArtikelWawiAktualisiert.Count + " aktualisiert.");
            Log.Debug(wawiSyncInfo.ArtikelWawiNeuExportiert.Count + " neu immportiert.");
            Log.Debug(wawiSyncInfo.ArtikelWawiDeaktiviert.Count + " deaktiviert.");

            Log.Debug("Zeitbuchungen für Abrechnung:");
            Log.Debug(wawiSyncInfo.GesamtanzahlZeitbuchungen4Abrechnung + " Zeitbuchungen für Abrechnung gefunden.");
            Log.Debug(wawiSyncInfo.Zeitbuchungen4AbrechnungNeu + " Zeitbuchungen für Abrechnung hinzugefügt.");
            Log.Debug(wawiSyncInfo.Zeitbuchungen4AbrechnungAktualisieren + " Zeitbuchungen für Abrechnung aktualisiert.");
            Log.Debug(wawiSyncInfo.Zeitbuchungen4AbrechnungLoeschen + " Zeitbuchungen für Abrechnung gelöscht/deaktiviert.");

            Log.Debug("Zeitbuchungen SYNC (ZE->Wawi):");
            Log.Debug(wawiSyncInfo.AnzahlZeitbuchungenExportiert + " Zeitbuchungen ins Wawi exportiert und in ZE als exportiert gekennzechnet.");

            Log.Debug("Zeitbuchungen SYNC (WaWi->ZE):");
            // Billed bookings synced into ZE and bookings flagged as synchronised in WaWi are
            // reported as two separate counters.
            Log.Debug(wawiSyncInfo.AnzahlAbgerechnetSynchronisiert + " abgerechnete Zeitbuchungen synchronisiert mit ZE.");

            Log.Debug("Zeitbuchungen (WaWi):");
            Log.Debug(wawiSyncInfo.AnzahlAbgerechnetAlsSynchronisiertMarkiert + " abgerechnete Zeitbuchungen als synchronisiert im Wawi gekennzeichnet.");
        }
        
    }
}
