using System;
using System.ServiceProcess;
using Common.Logging;
using Quartz;
using Zeiterfassung.SyncServiceConfig;

namespace Zeiterfassung.SyncService
{
    /// <summary>
    /// The sync service: the start connects the facade to the database of the settings and starts
    /// the scheduler with the three jobs; the stop waits for a running job and ends the scheduler.
    /// The service host calls OnStart/OnStop, the console mode StartService/StopService.
    /// </summary>
    public class ZeiterfassungSyncService : ServiceBase
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ZeiterfassungSyncService));

        private IScheduler scheduler;

        public ZeiterfassungSyncService()
        {
            ServiceName = "ZeiterfassungSyncService";
        }

        protected override void OnStart(string[] args)
        {
            StartService();
        }

        protected override void OnStop()
        {
            StopService();
        }

        public void StartService()
        {
            try
            {
                ZESyncServiceInstanceManager.AppStart(Settings.Instance.ConnectionString);
                scheduler = SyncScheduler.Create(Settings.Instance);
                scheduler.Start().GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Log.Error("Start fehlgeschlagen: " + ex.Message, ex);
                throw;
            }
            Log.Info("Zeiterfassung Sync-Dienst gestartet.");
        }

        public void StopService()
        {
            if (scheduler == null)
                return;
            Log.Info("Zeiterfassung Sync-Dienst wird beendet ...");
            scheduler.Shutdown(true).GetAwaiter().GetResult();
            scheduler = null;
            Log.Info("Zeiterfassung Sync-Dienst beendet.");
        }
    }
}
