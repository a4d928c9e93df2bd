/*
 * Process-wide client settings held in static properties. Language id, login, start and sort
 * values are tracked: their setters raise a shared change flag only when the value differs.
 * ResetSettings restores defaults and raises the flag, and SavedSettings clears it. So
 * SomethingChanged reports whether a tracked value changed, or a reset ran, since the last
 * SavedSettings; changing a value and back still leaves it true.
 */
using System;
using EvroLor.Utils;
using System.Xml.Schema;
using Evrolor.Common;
using System.Security.Cryptography;

namespace Evrolor.Common.Core.Zeiterfassung
{
    /// <summary>
    /// Einstellungen für AZE Client
    /// </summary>
    public static class UserSettings
    {

        /// <summary>
        /// Untracked: setting it does not raise SomethingChanged, and ResetSettings leaves it as it
        /// is.
        /// </summary>
        public static string UILanguage
        {
            get;
            set;
        }

        /// <summary>
        /// Bearbeiten Sprache; wird auf der Main Form einstellbar
        /// </summary>
        public static int bearbeitenSprache
        {
            get;
            set;
        }

        /// <summary>
        /// Like UILanguage, these int settings are untracked and not reset, and they start at 0.
        /// </summary>
        public static int onloneEditLanguagWnd
        {
            get;
            set;
        }

        public static int optionSwitchValue
        {
            get;
            set;
        }

        
        /// <summary>
        /// Assigning the current value again leaves the flag unchanged. For example, setting 7
        /// while lcid is 7 does nothing, while setting 8 stores it and raises the flag.
        /// </summary>
        public static int LCID
        {
            get
            {
                return lcid;
            }
            set
            {
                if (lcid != value)
                {
                    lcid = value;
                    somethingChanged = true;
                }
            }
        }
        /// <summary>
        /// Anmeldung mit diese-Definition erfolgt
        /// </summary>
        public static bool AutoLogin
        {
            get
            {

                return autoLogin;
            }
            set
            {
                if (autoLogin != value)
                {
                    autoLogin = value;
                    somethingChanged = true;
                }
            }
        }

        /// <summary>
        /// 'true' für Anmeldung mit Windows-Anmeldename;
        /// UserName kann Umlaute enthalten
        /// </summary>
        public static bool LoginAsWindowsUser
        {
            get
            {
                return loginAsWindowsUser;
            }
            set
            {
                if (loginAsWindowsUser != value)
                {
                    loginAsWindowsUser = value;
                    somethingChanged = true;
                }
            }
        }

        /// <summary>
        /// 'true' für Anmeldung erfolgt mit User-ID
        /// </summary>
        public static bool LoginWithUserID
        {
            get
            {
                return loginWithUserID;
            }
            set
            {
                if (loginWithUserID != value)
                {
                    loginWithUserID = value;
                    somethingChanged = true;
                }
            }
        }
        /// <summary>
        /// ClientSettingsProvider and SettingsFolder are untracked and are not cleared by
        /// ResetSettings.
        /// </summary>
        public static String ClientSettingsProvider
        {
            get;
            set;
        }

        public static String  SettingsFolder
        {
            get;
            set;
        }

        /// <summary>
        /// String != compares content, so assigning an equal string raises no flag, while null
        /// counts as different from the empty default.
        /// </summary>
        public static string LoginUserName
        {
            get
            {
                return loginUserName;
            }
            set
            {
                if (loginUserName != value)
                {
                    loginUserName = value;
                    somethingChanged = true;
                }
            }
        }
        public static Int64 LoginUserID
        {
            get
            {
                return loginUserID;
            }
            set
            {
                if (loginUserID != value)
                {
                    loginUserID = value;
                    somethingChanged = true;
                }
            }
        }
        /// <summary>
        /// Tracked like the other login values and cleared to an empty string by ResetSettings.
        /// </summary>
        public static string LoginPassword
        {
            get
            {
                return loginPassword;
            }
            set
            {
                if (loginPassword != value)
                {
                    loginPassword = value;
                    somethingChanged = true;
                }
            }
        }

        public static bool SkipStart
        {
            get
            {
                return skipStart;
            }
            set
            {
                if (skipStart != value)
                {
                    skipStart = value;
                    somethingChanged = true;
                }
            }
        }

        public static bool SortAscending
        {
            get
            {
                return sortAscending;
            }
            set
            {
                if (sortAscending != value)
                {
                    sortAscending = value;
                    somethingChanged = true;
                }
            }
        }

        /// <summary>
        /// Untracked and not reset.
        /// </summary>
        public static bool ExcelReportOnlySumRow
        {
            get;
            set;

        }

        #region Private
       /// <summary>
       /// Starting values, identical to those ResetSettings restores; sortAscending is the only one
       /// starting true.
       /// </summary>
       private static int lcid = 0;

        private static bool autoLogin = false;
        private static bool loginAsWindowsUser = false;
        private static bool loginWithUserID = false;
        private static string loginUserName = string.Empty;
        private static Int64 loginUserID = 0;
        private static string loginPassword = string.Empty;

        private static bool skipStart = false;

        private static bool sortAscending = true;


        /// <summary>
        /// Starts false, so a fresh process reports no changes until a tracked setter changes a
        /// value.
        /// </summary>
        private static bool somethingChanged = false;

        #endregion

        /// <summary>
        /// Gibt an, ob sich die Einstellungen geändert haben, seit sie das letzte mal gespeichert wurden.
        /// </summary>
        public static bool SomethingChanged
        {
            get
            {
                return somethingChanged;
            }
        }

        /// <summary>
        /// Setzt die Einstellungen auf die Standardwerte zurück.
        /// </summary>
        public static void ResetSettings()
        {
            lcid = 0;


            autoLogin = false;
            loginAsWindowsUser = false;
            loginWithUserID = false;
            loginUserName = string.Empty;
            loginUserID = 0;
            loginPassword = string.Empty;

            skipStart = false;

            sortAscending = true;

            somethingChanged = true;
        }


        /// <summary>
        /// The only place that clears the change flag. It writes nothing itself and only marks the
        /// current values as saved.
        /// </summary>
        public static void SavedSettings()
        {
            somethingChanged = false;
        }


    }
}
