using System;
using System.Xml;
using System.IO;
using System.Globalization;

namespace Zeiterfassung.SyncService.Common
{
    /// <summary>
    /// Resolves UI text keys from one XML language file under Resources, loaded lazily on first
    /// lookup.
    /// </summary>
    public class ResourceGetterUtil : Evrolor.Zeiterfassung.Data.Interfaces.IResourceGetter
    {
        XmlDocument resources;

        #region IResourceGetter Members

        string Evrolor.Zeiterfassung.Data.Interfaces.IResourceGetter.Get(string key)
        {
            // Loading happens once; after that the same document serves every lookup.
            if (resources == null)
            {
                LoadResources();
            }
         
            string value = null;

            try
            {
                // The key becomes part of an XPath expression, so keys must be valid element names
                // under /Lang.
                value = resources.DocumentElement.SelectSingleNode("/Lang/" + key).InnerText;
            }
            catch (Exception)
            {
                //Key does not exist inside Ressources, maybe a printer-file-name
            }
            // A missing key yields null rather than an exception; callers must handle null.
            return value;
        }

        public void LoadResources()
        {
            String settingsFile = null;

            //***LCID kann mittels <settings name="LCID" serializeAs="String"><value>2057</value></setting>
            //***überschrieben werden. Ist dann aber systemspezifisch (wird nicht im svc serialisiert).
            int LCID = CultureInfo.CurrentUICulture.LCID;
            // A configured LCID of 0 means unset, keeping the current UI culture.
            if (Zeiterfassung.SyncServiceConfig.Settings.Instance.LCID != 0)
            {
                LCID = Zeiterfassung.SyncServiceConfig.Settings.Instance.LCID;
            }
            //***Zur Laufzeit des Dienstes muss unbedingt der System-Pfad verwendet werden - nicht der relative Pfad:
                string resourceDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources");

                DirectoryInfo di = new DirectoryInfo(resourceDir);

                if (!di.Exists)
                {
                    // Without the directory, resources stays null and the next Get calls this
                    // method again.
                    return;
                }
                foreach (FileInfo fi in di.GetFiles("*.xml"))
                {
                    String xmlFile = Path.Combine(resourceDir, fi.Name);
                    XmlDocument doc = new XmlDocument();
                    doc.Load(xmlFile);
                    // Every XML file needs an LCID attribute on its root holding a base-10
                    // integer, or loading throws.
                    int fileLCID = Convert.ToInt32(doc.DocumentElement.SelectSingleNode("@LCID").Value, 10);
                    // 1031 is the fallback, used only if no file matching the wanted LCID turns
                    // up; the first 1031 file found wins.
                    if (fileLCID == 1031 && settingsFile == null)
                    {
                        settingsFile = xmlFile;
                    }
                    // A match on the wanted LCID always overrides the fallback, whatever the file
                    // order.
                    if (fileLCID == LCID)
                    {
                        settingsFile = xmlFile;
                    }
            }

            //Die Zeiterfassung durchsucht nur XMLs die eigene Sprach-ID hat oder 1031 dann Laden sie nur 1031
            resources = new XmlDocument();
            // If no file matched either LCID, settingsFile is still null here.
            resources.Load(settingsFile);
        }

        #endregion
    }
}
