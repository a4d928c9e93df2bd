using System;
using System.Reflection;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Licence;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Logic;
using Evrolor.Zeiterfassung.Logic.Service;
using Zeiterfassung.SyncService.Common;

namespace Zeiterfassung.SyncService
{
    /// <summary>
    /// Start of the facade for the sync service, the counterpart of the desktop's and the web
    /// client's instance managers.
    /// </summary>
    public static class ZESyncServiceInstanceManager
    {
        /// <summary>
        /// What the facade needs before the jobs run (as the desktop and web starts do): licence
        /// product, log module and version, the connection of Contect, facade, DB connection and
        /// UM4 singleton, the global cache, the database update, and the language files for the
        /// mail texts. The service works for all users as the administrator (user 0, the manager's
        /// login without password), whose units the user lists are read through. Throws when there
        /// is no connection string or the database cannot be reached.
        /// </summary>
        public static void AppStart(string connectionString)
        {
            LicensManager.ActiveApplication = ProduktList.Zeiterfassung;
            AppLogManager.AppModul = LogAppModul.ZeitErfassung;
            AppLogManager.Version = Assembly.GetExecutingAssembly().GetName().Version.ToString(3);
            DataLocalizer.Instance.ResourceGetter = new ResourceGetterUtil();

            if (string.IsNullOrWhiteSpace(connectionString))
                throw new InvalidOperationException("Keine Datenbank-Verbindung in den Einstellungen (SyncSettings.xml, ConnectionString).");

            EvroLor.Utils.Data.DAL.Contect.ConnectionString = connectionString;
            SingletonBusinessFacade bf = SingletonBusinessFacade.Instance;
            // As the desktop start does: the setter below builds the manager for this database only
            // when there is none.
            bf.UM4Manager = null;
            bf.ConnectionString = connectionString;
            SingletoneDBConnection.Instance.connectionString = connectionString;
            SingletoneUM4.Instance.am = bf.UM4Manager;

            var gc = GlobalCache.Instance;
            bf.UM4Manager.UpdateDatabase(false);

            string message = null;
            if (!bf.UM4Manager.AuthenticateStandalone(ref message))
                throw new InvalidOperationException("Anmeldung als Administrator (Benutzer 0) fehlgeschlagen: " + message);
        }
    }
}
