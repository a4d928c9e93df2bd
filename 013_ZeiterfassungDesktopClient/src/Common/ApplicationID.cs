/*
 * Makes sure a per-machine GUID is stored under a fixed HKLM registry key, and reads it back.
 * SetApplicationID writes a fresh GUID only when no existing value could be read. GetApplicationID
 * returns the stored GUID, or an empty GUID when the value is missing, unparsable or unreadable.
 */
using EvroLor.Utils.Data.BL;
using System;

namespace Zeiterfassung.DesktopClient.Common
{
    class ApplicationID
    {
        public static void SetApplicationID(string appDisplayName)
        {
            bool regValue = false;

            try
            {
                // If the key does not exist, OpenSubKey returns null and reading Name throws; the
                // catch logs this and regValue stays false, so the key is created below.
                object tmpRegValue = Microsoft.Win32.Registry.GetValue(
                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\EvroLor\\Zeiterfassung").Name, 
                    "ApplicationID", null);

                if (tmpRegValue != null)
                {
                    regValue = true;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }

            if (!regValue)
            {
                try
                {
                    // CreateSubKey opens the key if it already exists. The Guid is stored in its
                    // string form, which GetApplicationID parses back.
                    Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\\EvroLor\\Zeiterfassung")
                        .SetValue("ApplicationID", Guid.NewGuid());
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    Console.WriteLine("ERROR: write appID to reg HKLM");
                }
            }
        }

        public static Guid GetApplicationID()
        {
            // new Guid() is Guid.Empty, and TryParse also leaves Guid.Empty when parsing fails, so
            // callers get Guid.Empty for every failure case.
            Guid retVal = new Guid();      

            try
            {
                object tmpRegValue = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\EvroLor\\Zeiterfassung")
                    ?.GetValue("ApplicationID");

                if (tmpRegValue != null)
                {
                    Guid.TryParse(tmpRegValue.ToString(), out retVal);
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                Console.WriteLine("ERROR: read appID from reg HKLM");
            }

            return retVal;
        }

    }
}
