/*
 * Reads and writes the suite's Windows registry settings: a culture name under a per-user key, and
 * the install paths, versions and sync-service key of the suite's products under
 * HKEY_LOCAL_MACHINE. Product lookups go through GetEvroLorPath, which opens the hive in the
 * OS-native view and probes both the plain SOFTWARE branch and its Wow6432Node branch. GetRegValue
 * and DeleteSyncServiceUM4RegValue instead walk Registry.LocalMachine level by level and insert
 * the redirect node chosen by GetOSVersionDependentPath. The version and install-path readers
 * catch exceptions, log them through AppLogManager and return null or an empty string.
 * getUM4StartPath, the culture methods and GetEvroLorPath let exceptions reach the caller.
 */
using EvroLor.Utils.Data.BL;
using System;
using Microsoft.Win32;
using System.Globalization;
using System.Threading;


namespace Evrolor.Common
{
    public class RegistryService
    {
        const string root = "HKEY_CURRENT_USER";
        const string subkey = @"SOFTWARE\EvroLor\EvroLorSuite";
        /// <summary>
        /// Full path including the hive name, which is the form Registry.GetValue and
        /// Registry.SetValue expect. It resolves to
        /// HKEY_CURRENT_USER\SOFTWARE\EvroLor\EvroLorSuite, where writeCulture and getCultureName
        /// keep the Culture value.
        /// </summary>
        const string keyName = root + @"\" + subkey;
        const string machine = "HKEY_LOCAL_MACHINE";
        const string subkey_suite = @"SOFTWARE\EvroLor Solutions";
        const string subkey_um4 = "EvroLor UrlaubsManager 4";

        /// <summary>
        /// Opens the hive in the 64-bit view on a 64-bit OS and in the 32-bit view otherwise. A
        /// 32-bit process on 64-bit Windows therefore sees the native SOFTWARE tree instead of
        /// being redirected to Wow6432Node, so GetEvroLorPath can probe both branches explicitly.
        /// </summary>
        public static RegistryKey GetBaseRegistryKey(RegistryHive hive)
        {
            RegistryKey RegistryBase;
            
            if (System.Environment.Is64BitOperatingSystem)
            {
                RegistryBase =
                RegistryKey.OpenBaseKey(hive,
                RegistryView.Registry64);
            }
            else
            {
                // We are on a 32 bit operating system, do not use the Wow Dir.
                RegistryBase =
                RegistryKey.OpenBaseKey(hive,
                RegistryView.Registry32);
            }

            return RegistryBase;
        }

        /// <summary>
        /// Chooses by OS version and bitness: a 64-bit Windows with major version 6 or higher gets
        /// "Wow6432Node", all others get an empty string. Callers test for length 0 to mean no
        /// redirect node.
        /// </summary>
        public static string GetOSVersionDependentPath()
        {
            string key = "";

            // Check OS Windows version
            if (System.Environment.OSVersion.Version.Major >= 6 && System.Environment.Is64BitOperatingSystem)
            {
                key = @"Wow6432Node";
            }

            return key;
        }

        /// <summary>
        /// Same test as GetOSVersionDependentPath, but the result carries a leading backslash so it
        /// can be appended directly after a parent path. It is still empty when no redirect node
        /// applies.
        /// </summary>
        public static string GetOSVersionDependentPathV2()
        {
            string key = "";

            // Check OS Windows version
            if (System.Environment.OSVersion.Version.Major >= 6 && System.Environment.Is64BitOperatingSystem)
            {
                key = @"\Wow6432Node";
            }

            return key;
        }

        /// <summary>
        /// Finds a product key by opening both SOFTWARE\appLocalPath and
        /// SOFTWARE\Wow6432Node\appLocalPath read-only in the native view, returning whichever
        /// exists. Example: "Evrolor\Warenwirtschaft" probes SOFTWARE\Evrolor\Warenwirtschaft and
        /// its Wow6432Node counterpart. If neither exists the result is null; every caller here
        /// checks for that except getUM4StartPath.
        /// </summary>
        public static RegistryKey GetEvroLorPath(string appLocalPath)
        {
            RegistryKey productKey = null;

            OperatingSystem osInfo = System.Environment.OSVersion;

            RegistryKey registryBase =
                GetBaseRegistryKey(RegistryHive.LocalMachine);

            string SubKeyName = @"SOFTWARE";
            string SubKeyWow = @"SOFTWARE\\Wow6432Node";
            // A null or blank appLocalPath leaves both paths unextended, so the SOFTWARE key
            // itself and the Wow6432Node key are tested.
            if(!string.IsNullOrWhiteSpace(appLocalPath))
            {
                SubKeyName = SubKeyName + @"\" + appLocalPath;
                SubKeyWow = SubKeyWow + @"\" + appLocalPath;
            }
            RegistryKey registrySubKey = registryBase.OpenSubKey(SubKeyName);
            RegistryKey registrySubKeyWow = registryBase.OpenSubKey(SubKeyWow);

            if (registrySubKey != null && registrySubKeyWow == null)
            {
                productKey = registrySubKey;
            }
            else if (registrySubKey == null && registrySubKeyWow != null)
            {
                productKey = registrySubKeyWow;
            }
            else if (registrySubKey != null && registrySubKeyWow != null)
            {
                // Windows 7 has Version as "6.1.760.."
                // That it odd as Vista has Version "6.0.60.."
                if ((osInfo.Version.Major == 6) &&
                    (osInfo.Version.MajorRevision == 1))
                {
                    // When both keys exist, the Wow6432Node key is chosen only for OS major
                    // version 6 with major revision 1. Any other OS version takes the plain
                    // SOFTWARE key.
                    productKey = registrySubKeyWow;
                }
                else
                {
                    productKey = registrySubKey;
                }
            }

            // Null when neither key could be opened.
            return (productKey);
        }

        /// <summary>
        /// Stores the current thread's culture name, for example "de-DE", as the Culture value
        /// under keyName. Registry.SetValue creates the key if it does not exist yet.
        /// </summary>
        public static void writeCulture()
        {
            CultureInfo ci = Thread.CurrentThread.CurrentCulture;
            Registry.SetValue(keyName, "Culture", ci.Name);
        }

        /// <summary>
        /// Returns the stored culture name, falling back to standardwert, or to "de-DE" when
        /// standardwert is null. Registry.GetValue returns null only when the key itself is
        /// missing; in that case the default is written so the next call finds it. If the key
        /// exists but lacks a Culture value, the default is returned without being written.
        /// </summary>
        public static string getCultureName(string standardwert)
        {
            if (standardwert == null)
            {
                standardwert = "de-DE";
            }
            object storedCulture = Registry.GetValue(keyName, "Culture", standardwert);
            string culture;
            if (storedCulture == null)
            {
                Registry.SetValue(keyName, "Culture", standardwert);
                culture = standardwert;
            }
            else
            {
                // A Culture value stored as a non-string registry type makes this cast throw, and
                // the exception reaches the caller.
                culture = (string)storedCulture;
            }
            return culture;
        }

        /// <summary>
        /// Delegates with null, so "de-DE" is the fallback.
        /// </summary>
        public static string getCultureName()
        {
            return getCultureName(null);
        }

        /// <summary>
        /// Reads the Version value of the UrlaubsManager 4 product key; a missing key yields an
        /// empty string. A missing Version value makes ToString throw inside the try, so the
        /// exception is logged and the empty string is still returned. IN and OUT log lines bracket
        /// the lookup.
        /// </summary>
        public static string GetUM4Version()
        {
            AppLogManager.Info("GetUM4Version IN");
            string version = "";
            try
            {
                RegistryKey el = GetEvroLorPath("EvroLor Solutions\\EvroLor UrlaubsManager 4");
                if (el != null)
                {
                    version = el.GetValue("Version").ToString();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
            AppLogManager.Info("GetUM4Version OUT");

            return version;
        }

        /// <summary>
        /// Returns the Path value of the Warenwirtschaft product key. The result is null when the
        /// key is missing or reading fails; failures are logged.
        /// </summary>
        public static string GetWawiInstallPath()
        {
            AppLogManager.Info("GetWawiInstallPath IN");
            string WawiInstallPath = null;
            try
            {
                RegistryKey registryKey = GetEvroLorPath(@"Evrolor\Warenwirtschaft");
                if (registryKey != null)
                {
                    WawiInstallPath = registryKey.GetValue("Path").ToString();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                WawiInstallPath = null;
            }
            AppLogManager.Info("GetWawiInstallPath Out");
            return WawiInstallPath;
        }

        /// <summary>
        /// Reads the Path value of the UrlaubsManager 4 key with no null check or catch. A missing
        /// key or value raises an exception that reaches the caller.
        /// </summary>
        public static string getUM4StartPath()
        {
            RegistryKey el = GetEvroLorPath("EvroLor Solutions\\EvroLor UrlaubsManager 4");
            return el.GetValue("Path").ToString();
        }

        /// <summary>
        /// Auslesen des Installationspfades der ZE2
        /// </summary>
        /// <returns></returns>
        public static string GetZEInstallPath()
        {
            string ZEInstallPath = null;
            try
            {
                RegistryKey registryKey = GetEvroLorPath("EvroLor Solutions\\EvroLor Zeiterfassung");
                if (registryKey != null)
                {
                    // A missing Path value makes ToString throw; the catch logs it with the
                    // not-installed message and null is returned.
                    ZEInstallPath = registryKey.GetValue("Path").ToString();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "Zeiterfassung nicht installiert !!!");
                ZEInstallPath = null;
            }
            return ZEInstallPath;
        }

        /// <summary>
        /// Auslesen des Installationspfades der ZES
        /// </summary>
        /// <returns></returns>
        public static string GetZE_2_InstallPath()
        {
            string ZES_InstallPath = null;
            try
            {
                RegistryKey registryKey = GetEvroLorPath("EvroLor Solutions\\EvroLor Zeiterfassung 2");
                // Falls back to the Zeiterfassung key when no Zeiterfassung 2 key exists, so a
                // path is found if either product key is present.
                if (registryKey == null)
                {
                    registryKey = GetEvroLorPath("EvroLor Solutions\\EvroLor Zeiterfassung");
                }
                if (registryKey != null)
                {
                    ZES_InstallPath = registryKey.GetValue("Path").ToString();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "Zeiterfassung nicht installiert !!!");
                ZES_InstallPath = null;
            }
            return ZES_InstallPath;
        }
        /// <summary>
        /// Auslesen des Installationspfades der ZES
        /// </summary>
        /// <returns></returns>
        public static string GetInfoBoard_InstallPath()
        {
            string ZES_InstallPath = null;
            try
            {
                // Reads the same Zeiterfassung 2 key as GetZE_2_InstallPath, but without the
                // fallback, and logs failures with the Infoboard message.
                RegistryKey registryKey = GetEvroLorPath("EvroLor Solutions\\EvroLor Zeiterfassung 2");
                if (registryKey != null)
                {
                    ZES_InstallPath = registryKey.GetValue("Path").ToString();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "Evrolor Infoboard nicht installiert !!!");
                ZES_InstallPath = null;
            }
            return ZES_InstallPath;
        }

        /// <summary>
        /// Walks each level of HKLM\SOFTWARE[\Wow6432Node]\EvroLor\UrlaubsManager4\UM4SyncService
        /// separately. That way path ends up holding the deepest existing key plus a note on which
        /// level is missing, and that note is logged. Returns null when any level or the value is
        /// missing.
        /// </summary>
        public static string GetRegValue(String key) // z.B key: VersionNr
        {
            // Opens the key “HKEY_LOCAL_MACHINE\\SOFTWARE\\EvroLor\\UrlaubsManager4\\UM4SyncService” for reading. 
            // uses the Registry class to work with registry values. The RegistryKey.GetValue method returns the
            // value for a given registry value name. It returns a null reference if the given registry value name doesn't exists.

            RegistryKey localKey;
            string erg = null;
            object el;
            string path = null;
            try
            {
                // The redirect node depends on the OS version and bitness; see GetOSVersionDependentPath.
                string os64or32 = GetOSVersionDependentPath();
                // An empty redirect node means the walk is
                // HKLM\SOFTWARE\EvroLor\UrlaubsManager4\UM4SyncService.
                if (os64or32.Length == 0)
                {
                    localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE");
                    if (localKey == null)
                    {
                        path = "Registry\\LocalMachine\\SOFTWARE existiert nicht.";
                    }
                    else
                    {
                        // Each deeper level is reopened from the hive root. On success, path is
                        // overwritten with the RegistryKey.Name of the key just found, which
                        // includes the hive name.
                        path = localKey.Name;      //gibt verwendeten RegistryPath aus, darf nicht null sein, sonst kann nix gemacht werden 
                        localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey("EvroLor");
                        if (localKey == null)
                        {
                            // Example: with SOFTWARE present but EvroLor missing, path becomes
                            // "HKEY_LOCAL_MACHINE\SOFTWARE\EvroLor existiert nicht." and localKey
                            // stays null.
                            path += "\\EvroLor existiert nicht.";
                        }
                        else
                        {
                            path = localKey.Name;      //gibt verwendeten RegistryPath aus, darf nicht null sein, sonst kann nix gemacht werden 
                            localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey("EvroLor").OpenSubKey("UrlaubsManager4");
                            if (localKey == null)
                            {
                                path += "\\UrlaubsManager4 existiert nicht.";
                            }
                            else
                            {
                                path = localKey.Name;      //gibt verwendeten RegistryPath aus, darf nicht null sein, sonst kann nix gemacht werden 
                                localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey("EvroLor").OpenSubKey("UrlaubsManager4").OpenSubKey("UM4SyncService");
                                if (localKey == null)
                                {
                                    path += "\\UM4SyncService existiert nicht.";
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Redirect branch: the same walk with os64or32 inserted after SOFTWARE, giving
                    // HKLM\SOFTWARE\Wow6432Node\EvroLor\UrlaubsManager4\UM4SyncService.
                    localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE");
                    if (localKey == null)
                    {
                        path = @"\Registry\LocalMachine\SOFTWARE' existiert nicht.";
                    }
                    else
                    {
                        path = localKey.Name;      //gibt verwendeten RegistryPath aus, darf nicht null sein, sonst kann nix gemacht werden 
                        localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey(os64or32);
                        if (localKey == null)
                        {
                            path = path + "\\" + os64or32 + " existiert nicht.";
                        }
                        else
                        {
                            path = localKey.Name;      //gibt verwendeten RegistryPath aus, darf nicht null sein, sonst kann nix gemacht werden 
                            localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey(os64or32).OpenSubKey("EvroLor");
                            if (localKey == null)
                            {
                                path += "\\EvroLor existiert nicht.";
                            }
                            else
                            {
                                path = localKey.Name;      //gibt verwendeten RegistryPath aus, darf nicht null sein, sonst kann nix gemacht werden 
                                localKey = localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey(os64or32).OpenSubKey("EvroLor").OpenSubKey("UrlaubsManager4");
                                if (localKey == null)
                                {
                                    path += "\\UrlaubsManager4 existiert nicht.";
                                }
                                else
                                {
                                    path = localKey.Name;      //gibt verwendeten RegistryPath aus, darf nicht null sein, sonst kann nix gemacht werden 
                                    localKey = localKey = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey(os64or32).OpenSubKey("EvroLor").OpenSubKey("UrlaubsManager4").OpenSubKey("UM4SyncService");
                                    if (localKey == null)
                                    {
                                        // This note is joined with a dot, so it reads
                                        // "...\UrlaubsManager4.UM4SyncService existiert nicht."
                                        path += ".UM4SyncService existiert nicht.";
                                    }
                                }
                            }
                        }
                    }
                }



                // localKey is non-null only when every level, including UM4SyncService, was
                // opened. A missing value name then leaves erg null.
                if (localKey != null)
                {
                    el = localKey.GetValue(key);
                    if (el != null)
                    {
                        // The cast needs a string value. A value of another registry type throws,
                        // is logged by the catch, and null is returned.
                        erg = (string)el;
                    }
                }
                else
                {
                    // Here path holds the deepest existing key plus the note on the missing level;
                    // it is logged at Important level.
                    if (path != null)
                    {
                        AppLogManager.Important(path);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
            return erg;
        }

        /// <summary>
        /// Deletes the UM4SyncService subtree, picking the plain or Wow6432Node branch as
        /// GetRegValue does. Only UrlaubsManager4 is opened writable, as DeleteSubKeyTree requires.
        /// If UrlaubsManager4 is missing, nothing happens. A missing higher level, a missing
        /// UM4SyncService (throwOnMissingSubKey is true) or lacking write access to HKLM throws,
        /// and the exception is only logged.
        /// </summary>
        public static void DeleteSyncServiceUM4RegValue()
        {
            try
            {
                RegistryKey localKey;
                string os64or32 = GetOSVersionDependentPath();
                if (os64or32.Length == 0)
                {
                    localKey = Registry.LocalMachine.
                        OpenSubKey("SOFTWARE").
                        OpenSubKey("EvroLor").
                        OpenSubKey("UrlaubsManager4", true);
                }
                else
                {
                    localKey = Registry.LocalMachine.
                        OpenSubKey("SOFTWARE").
                        OpenSubKey(os64or32).
                        OpenSubKey("EvroLor").
                        OpenSubKey("UrlaubsManager4", true);
                }

                if(localKey != null)
                {
                    localKey.DeleteSubKeyTree("UM4SyncService", true);
                }
            }
            catch ( Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }
    }
}
