/*
 * Starts and switches the desktop application's data layer. AppStart records the connection
 * string, sets the licence product and the log module with the assembly version, and tests the
 * connection. It then hands the string to the static Contect, the business facade and the shared
 * DB connection, builds a fresh AbsenceManager and updates the database. NewConnectionString
 * clears all caches before switching and rebuilds the facade, while LogOff only clears caches and
 * log-in state. NewLogin copies the facade's current manager into SingletoneUM4 after a switch.
 */
using Evrolor.Zeiterfassung.Database;
using Zeiterfassung.DataAccess;
using Evrolor.Zeiterfassung.Logic;
using System;
using System.Reflection;
using Evrolor.Zeiterfassung.Logic.Service;
using EvroLor.Utils.Licence;
using EvroLor.Utils.Data.DAL;
using EvroLor.Utils.Data.BL;
using EvroLor.AbsenceManagement;
using EvroLor.DataManagement;
using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Logic
{
    public static class ZEDesktopInstanceManager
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
        /// Returns true only after the database update succeeded, and false for a blank string, a
        /// failed connection test or any exception. For a blank string connString keeps the value
        /// passed in, since it is assigned before the check; after a failed test or an exception it
        /// is null.
        /// </summary>
        public static bool AppStart(string connectionString)
        {
            SingletonBusinessFacade      bf;
            SingletoneUM4                um4;
            SingletoneDBConnection       dbConn;
            System.Version assVersion;

            try
            {
                connString              = connectionString;
                LicensManager.ActiveApplication = ProduktList.Zeiterfassung;
                assVersion = Assembly.GetExecutingAssembly().GetName().Version;
                EvroLor.Utils.Data.BL.AppLogManager.AppModul = LogAppModul.ZeiterfassungDesktop;
                EvroLor.Utils.Data.BL.AppLogManager.Version = assVersion.ToString(3);
                bf = SingletonBusinessFacade.Instance;
                um4 = SingletoneUM4.Instance;
                dbConn = SingletoneDBConnection.Instance;

                #region Serverprüfung über einen Verbindungstest, damit auch Server ohne Ping-Antwort genutzt werden können

                if (string.IsNullOrWhiteSpace(connectionString))
                {
                    return false;
                }

                if (!bf.TestConnection(connectionString))
                {
                    connString = null;
                    return false;
                }

                #endregion


                EvroLor.Utils.Data.DAL.Contect.ConnectionString = connectionString;
                // The licence is read anew from this database, not kept from the one before.
                LicService.ResetLicense();

                // Clearing the manager makes the ConnectionString setter create a new
                // AbsenceManager for this string instead of keeping the previous one.
                bf.UM4Manager = null;
                bf.ConnectionString = connectionString;
                bf.UM4Manager.GetGlobalParameter("PERMISSION_INHERITANCE", false);
                dbConn.connectionString = connectionString;
                // SingletoneUM4 shares the same manager object as the facade.
                um4.am = bf.UM4Manager;

                var gc = GlobalCache.Instance;
                
                bf.UM4Manager.UpdateDatabase(false);


                return true;
            }
            catch
            {
                // Every connection store is cleared, so IsConnEmpty reports true and no singleton
                // keeps the rejected string.
                connString = null;
                EvroLor.Utils.Data.DAL.Contect.ConnectionString = null;
                SingletonBusinessFacade.Instance.ConnectionString = null;
                SingletoneDBConnection.Instance.connectionString = null;
                return false;
            }
        }

        /// <summary>
        /// Unlike AppStart, this runs no connection test and catches no exceptions, so a failure
        /// reaches the caller after the caches have already been cleared. SetEmptyAmInstance must
        /// run before the setter so a new manager is created; SingletoneUM4.Instance.am is not
        /// changed here, NewLogin does that.
        /// </summary>
        public static void NewConnectionString(string connectionString)
        {
            connString = connectionString;
            ResetGlobalCache();
            EvroLor.Utils.Data.DAL.Contect.ConnectionString = connectionString;

            SingletonBusinessFacade.SetEmptyAmInstance();

            SingletonBusinessFacade.Instance.ConnectionString = connectionString;
            SingletoneDBConnection.Instance.connectionString = connectionString;

            // Neulesen buchungsfehler einstellungen
            TimeTableErrorSettingsManager.Refresh();

            GlobalCache gc = GlobalCache.Instance;
            SingletonBusinessFacade.Instance.UM4Manager.UpdateDatabase(false);
            AppLogManager.ResetToLogOut();
            LicService.ResetLicense();
        }

        /// <summary>
        /// Clears the time-tracking cache, the user, parameter and attribute managers, user
        /// settings, date lists and both DBCache classes, this project's and the utilities';
        /// connection strings stay set.
        /// </summary>
        public static void ResetGlobalCache()
        {
            GlobalCache.ResetZEGlobalCache();
            AbsenceUserManagerStatic.Refresh();
            GlobalParameterManager.Refresh();
            UserAttributeManagerStatic.Refresh();
            UserSettingsManager.Reset();
            DateListManager.CacheClear();
            Database.DBCache.ResetZEGlobalcacheDB();
            EvroLor.Utils.DBCache.ResetZEGlobalcacheDB();
        }

        public static void NewLogin()
        {
            SingletoneUM4.Instance.am = SingletonBusinessFacade.Instance.UM4Manager;
        }

        public static void LogOff()
        {
            // The connection is kept; only caches, booking error settings and log-in state are
            // reset.
            ResetGlobalCache();

            TimeTableErrorSettingsManager.Refresh();

            AppLogManager.ResetToLogOut();
            
        }

        public static bool IsConnEmpty()
        {
            return string.IsNullOrWhiteSpace(connString);
        }

        /// <summary>
        /// Contect gets an empty string while the other stores get null; IsConnEmpty looks only at
        /// connString.
        /// </summary>
        public static void ConnectionStringReset()
        {
            connString = null;
            SingletonBusinessFacade.Instance.ConnectionString = null;
            EvroLor.Utils.Data.DAL.Contect.ConnectionString = string.Empty;
        }

    }
}
