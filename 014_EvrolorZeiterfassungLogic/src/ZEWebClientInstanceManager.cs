/*
 * Starts and switches the web client's data layer, following the desktop sequence with some
 * differences. AppStart points Contect, the business facade and the shared DB connection at one
 * string and updates the database without a connection test or exception handling, so failures
 * reach the caller. It keeps an existing AbsenceManager instead of clearing it first.
 * NewConnectionString, the cache reset, log-in and log-off follow the desktop steps, and one extra
 * method clears the logged-in user's calendar cache in the manager.
 */
using Evrolor.Zeiterfassung.Database;
using Zeiterfassung.DataAccess;
using Evrolor.Zeiterfassung.Logic;
using System.Reflection;
using System;
using Evrolor.Zeiterfassung.Logic.Service;
using EvroLor.Utils.Licence;
using EvroLor.Utils.Data.DAL;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Logic
{
    public static class ZEWebClientInstanceManager
    {
        private static string connString;
        public static string ConnectionString
        {
            get
            {
                return connString;
            }
        }
      
        /// <summary>
        /// A blank string is stored in connString and the method returns before any connection
        /// string is assigned to the singletons.
        /// </summary>
        public static void AppStart(string connectionString)
        {
            SingletonBusinessFacade      bf;
            SingletoneUM4                um4;
            SingletoneDBConnection       dbConn;
            System.Version assVersion;
            connString = connectionString;

            LicensManager.ActiveApplication = ProduktList.Zeiterfassung;
            assVersion = Assembly.GetExecutingAssembly().GetName().Version;
            EvroLor.Utils.Data.BL.AppLogManager.AppModul = LogAppModul.ZeiterfassungDesktop;
            EvroLor.Utils.Data.BL.AppLogManager.Version = assVersion.ToString(3);
            bf = SingletonBusinessFacade.Instance;
            um4 = SingletoneUM4.Instance;
            dbConn = SingletoneDBConnection.Instance;

            if (string.IsNullOrWhiteSpace(connectionString))
            {
                return;
            }

            EvroLor.Utils.Data.DAL.Contect.ConnectionString = connectionString;

            bf.ConnectionString = connectionString;
            dbConn.connectionString = connectionString;
            // The facade creates an AbsenceManager only when it has none, so a repeated call keeps
            // the earlier manager.
            um4.am = bf.UM4Manager;

            var gc = GlobalCache.Instance;
            bf.UM4Manager.UpdateDatabase(false);


            // Repeating the assignments after the update builds another SQL client in the facade
            // but keeps its manager, since the setter only creates one when none exists.
            EvroLor.Utils.Data.DAL.Contect.ConnectionString = connectionString;
            bf.ConnectionString = connectionString;
            dbConn.connectionString = connectionString;
        }

        public static void NewConnectionString(string connectionString)
        {
            SingletonBusinessFacade      bf;
            SingletoneDBConnection       dbConn;

            connString = connectionString;
            ResetGlobalCache();
            EvroLor.Utils.Data.DAL.Contect.ConnectionString = connectionString;

            // The facade is replaced before the setter so the new string gets a fresh
            // AbsenceManager; SingletoneUM4 is only updated by NewLogin.
            SingletonBusinessFacade.SetEmptyAmInstance();
            bf = SingletonBusinessFacade.Instance;
            dbConn = SingletoneDBConnection.Instance;

            bf.ConnectionString = connectionString;
            dbConn.connectionString = connectionString;
            // Neulesen buchungsfehler einstellungen
            TimeTableErrorSettingsManager.Refresh();

            SingletonBusinessFacade.Instance.UM4Manager.UpdateDatabase(false);

            AppLogManager.ResetToLogOut();

            LicService.ResetLicense();
        }

        public static void ResetGlobalCache()
        {
            GlobalCache.ResetZEGlobalCache();
            AbsenceUserManagerStatic.Refresh();
            GlobalParameterManager.Refresh();
            UserAttributeManagerStatic.Refresh();
            UserSettingsManager.Reset();
            DateListManager.CacheClear();
            EvroLor.Utils.DBCache.ResetZEGlobalcacheDB();
            Database.DBCache.ResetZEGlobalcacheDB();
        }
        /// <summary>
        /// Clears the manager's cached calendar entries of the logged-in user and nulls the cache
        /// timestamp and the start and end values; it requires the facade to have a manager.
        /// </summary>
        public static void ResetAbsenceMenagerCache()
        {
            SingletonBusinessFacade.Instance.UM4Manager.CalEntryOfLoggedUserCache.Clear();
            SingletonBusinessFacade.Instance.UM4Manager.CalEntryOfLoggedUserTimeStamp = null;

            SingletonBusinessFacade.Instance.UM4Manager.startCacheOfLogged = null;
            SingletonBusinessFacade.Instance.UM4Manager.endCacheOfLogged = null;


        }
        public static void NewLogin()
        {
            SingletoneUM4.Instance.am = SingletonBusinessFacade.Instance.UM4Manager;
        }

        public static void LogOff()
        {
            // The connection stays set; only caches, booking error settings and log state are
            // reset.
            ResetGlobalCache();

            AppLogManager.ResetToLogOut();

            TimeTableErrorSettingsManager.Refresh();

            AppLogManager.ResetToLogOut();
        }

        public static bool IsConnEmpty()
        {
            // Checks only connString, not the singletons' connection strings.
            return string.IsNullOrWhiteSpace(connString);
        }

        public static void ConnectionStringReset()
        {
            connString = null;
            SingletonBusinessFacade.Instance.ConnectionString = null;
            EvroLor.Utils.Data.DAL.Contect.ConnectionString = string.Empty;
        }

        
    }
}
