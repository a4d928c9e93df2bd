/*
 * Reads sync settings from an XML file through one lazily created shared instance. A
 * SyncSettings.xml beside the executable overrides the one under the common application data
 * folder.
 */
using EvroLor.Utils.Data.BL;
using System;
using System.IO;
using System.Xml;

namespace Zeiterfassung.DesktopClient
{
	public class AppSettings
	{
		private static AppSettings instance;

		private AppSettings() { }

		public static AppSettings Instance
		{
			get
			{
				// The instance is created on first access, and every later access returns that
				// same object.
				if (instance == null)
				{
					instance = new AppSettings();
				}
				return instance;
			}
		}

		public void LoadSettings()
		{
			string xmlSyncSettingsPath = Path.Combine(
				Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
				"EvroLor Solutions", "Zeiterfassung", "SyncSettings.xml");

            string exePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyncSettings.xml");

            // The executable's own copy wins whenever it exists.
            if (File.Exists(exePath))
            {
                xmlSyncSettingsPath = exePath;
            }

            try
			{
				XmlDocument xDocSyncSettings = new XmlDocument();
				// A null resolver stops the parser from fetching external DTDs or entities.
				xDocSyncSettings.XmlResolver = null;
				xDocSyncSettings.Load(xmlSyncSettingsPath);

				XmlElement xmlElemSyncSettings = xDocSyncSettings.DocumentElement;
			}
			catch (Exception ex)
			{
				// Missing-file or parse errors are only logged, so callers see no exception.
				AppLogManager.Error(ex);
			}
		}
	}
}
