/*
 * Holds the sync service settings as one lazily created shared object: language id, two connection
 * strings, SMTP options, intervals, admin address and import directory. LoadSettings picks the
 * file in this order: the remote path from RemoteSettingsPath if set, else a SyncSettings.xml
 * beside the executable if it exists, else the one under common application data. It then reads
 * each element on its own, decrypting the connection strings and SMTP password with Cryptor.
 * SaveSettings builds a new document with the same element names and encrypts the same three
 * values. UI controls read and assign the properties, and changes reach the file only when
 * SaveSettings runs.
 */
using System;
using System.Xml;
using System.IO;
using EvroLor.Common;
using Evrolor.Common;

namespace Zeiterfassung.SyncServiceConfig
{
    public class Settings
    {
        /// <summary>
        /// Stays null until the first read of Instance, which both creates and loads it.
        /// </summary>
        static Settings instance;
        private Settings() { }

        /// <summary>
        /// The first access runs LoadSettings, so callers get an object already filled from the
        /// file, or left at defaults if the file could not be read. Later accesses return the same
        /// object without re-reading the file.
        /// </summary>
        public static Settings Instance
        {
            get
            {
                if(instance == null)
                {
                    instance = new Settings();
                    instance.LoadSettings();
                }

                return instance;
            }
        }

        #region Properties
        #region Lanuage

        int lcid;
        public int LCID
        {
            get
            {
                return lcid;
            }
            set
            {
                this.lcid = value;
            }
        }
        #endregion

        #region Connection

        /// <summary>
        /// Held decrypted in memory and stored encrypted in the file.
        /// </summary>
        string connectionstring;
        public string ConnectionString
        {
            get
            {
                return this.connectionstring;
            }
            set
            {
                this.connectionstring = value;
            }
        }

        /// <summary>
        /// Edited through ucWawiConnect and, like ConnectionString, stored encrypted in the file.
        /// </summary>
        string wawiConnectionString;
        public string WawiConnectionString
        {
            get
            {
                return this.wawiConnectionString;
            }
            set
            {
                this.wawiConnectionString = value;
            }
        }

        #endregion

        #region Smtp
        string smtpserver;
        public string SmtpServer
        {
            get
            {
                return this.smtpserver;
            }
            set
            {
                this.smtpserver = value;
            }
        }

        int smtpport;
        public int SmtpPort
        {
            get
            {
                return this.smtpport;
            }
            set
            {
                this.smtpport = value;
            }
        }

        string smtpmail;
        public string SmtpMail
        {
            get
            {
                return this.smtpmail;
            }
            set
            {
                this.smtpmail = value;
            }
        }

        string smtpname;
        public string SmtpName
        {
            get
            {
                return this.smtpname;
            }
            set
            {
                this.smtpname = value;
            }
        }

        bool smtpssl;
        public bool SmtpSSL
        {
            get
            {
                return this.smtpssl;
            }
            set
            {
                this.smtpssl = value;
            }
        }

        bool smtplogin;
        public bool SmtpLogin
        {
            get
            {
                return this.smtplogin;
            }
            set
            {
                this.smtplogin = value;
            }
        }

        string smtpuser;
        public string SmtpUser
        {
            get
            {
                return this.smtpuser;
            }
            set
            {
                this.smtpuser = value;
            }
        }

        /// <summary>
        /// Plain text in memory; encrypted only when written by SaveSettings.
        /// </summary>
        string smtppw;
        public string SmtpPW
        {
            get
            {
                return this.smtppw;
            }
            set
            {
                this.smtppw = value;
            }
        }

        bool smtpSendAsUser;
        public bool SmtpSendAsUser
        {
            get
            {
                return this.smtpSendAsUser;
            }
            set
            {
                this.smtpSendAsUser = value;
            }
        }

        /// <summary>
        /// This is the stored flag; the getter below combines it with smtpSendAsUser.
        /// </summary>
        bool smtpUserCC;
        public bool SmtpUserCC
        {
            get
            {
                // True only when both flags are set. With SmtpUserCC set true and SmtpSendAsUser
                // false, this returns false, and SaveSettings, which reads through this getter,
                // writes False.
                return this.smtpUserCC && this.smtpSendAsUser;
            }
            set
            {
                this.smtpUserCC = value;
            }
        }

        public string AdminMail { get; set; }
        #endregion

        #region Intervalls

        int shortinterval;
        public int ShortInterval
        {
            get
            {
                return shortinterval;
            }
            set
            {
                this.shortinterval = value;
            }
        }

        int wawiSyncInterval;
        public int WawiSyncInterval
        {
            get
            {
                return this.wawiSyncInterval;
            }
            set
            {
                this.wawiSyncInterval = value;
            }
        }

        /// <summary>
        /// Null until LoadSettings reads both LongIntervalHour and LongIntervalMinute successfully,
        /// or a caller assigns it.
        /// </summary>
        TimeOfDay longinterval;
        public TimeOfDay LongInterval
        {
            get
            {
                return longinterval;
            }
            set
            {
                this.longinterval = value;
            }
        }
        #endregion

        #region Import
        /// <summary>
        /// Set from ucImportSettings; null when the ImportDir element was never read.
        /// </summary>
        public string ImportDir { get; set; }
        #endregion


        #endregion


        /// <summary>
        /// May be called again to re-read the file. Any entry that fails to load leaves the value
        /// the property already held, which is 0, false or null on the first load.
        /// </summary>
        public void LoadSettings()
        {
        
            //Filepath
            string filePath = "";
            // A non-null remote path takes precedence over both local locations.
            var remoteSettings = RemoteSettingsPath.Instance.path;

            if (remoteSettings != null)
            {
                filePath = remoteSettings;
            }
            else
            {
                filePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"EvroLor Solutions\Zeiterfassung\SyncSettings.xml");

                // The file beside the executable wins over the common application data file, but
                // only when it exists.
                string appFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"SyncSettings.xml");
                if (File.Exists(appFolder))
                    filePath = appFolder;
            }

            //Get XML
            XmlElement root = null;
            // Any failure here, such as a missing file or malformed XML, returns at once and
            // leaves every property unchanged.
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(filePath);
                root = doc.DocumentElement;
            }
            catch (Exception) { return; }
            // Only used for the three encrypted entries: ConnectionString, WawiConnectionString
            // and SmtpPW.
            Cryptor c = new Cryptor();

            // load lcid
            try
            {
                // GetElementsByTagName searches the whole tree, and only the first match is used.
                // A missing element gives a null node, so InnerText throws and the catch skips
                // just this property. Because each entry has its own try block, the remaining
                // entries still load.
                XmlNodeList lcids = root.GetElementsByTagName("LCID");
                LCID = XmlConvert.ToInt32(lcids[0].InnerText);
            }
            catch (Exception) { Console.WriteLine("ERROR: loading language settings"); }

            // load connectionstring
            try
            {
                XmlNodeList csl = root.GetElementsByTagName("ConnectionString");
                // The file holds the encrypted text; the property receives Cryptor's decrypted
                // result.
                ConnectionString = c.Decrypt(csl[0].InnerText);
            }
            catch(Exception) { Console.WriteLine("ERROR: load ConnectionString"); }

            // load connectionstring wawi
            try
            {
                XmlNodeList csl = root.GetElementsByTagName("WawiConnectionString");
                WawiConnectionString = c.Decrypt(csl[0].InnerText);
            }
            catch (Exception) { Console.WriteLine("ERROR: load WawiConnectionString"); }

            // load Smtp Infos
            try
            {
                XmlNodeList ssvrl = root.GetElementsByTagName("SmtpServer");
                SmtpServer = ssvrl[0].InnerText;
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList sportl = root.GetElementsByTagName("SmtpPort");
                SmtpPort = XmlConvert.ToInt32(sportl[0].InnerText);
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList smlml = root.GetElementsByTagName("SmtpMail");
                SmtpMail = smlml[0].InnerText;
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList snml = root.GetElementsByTagName("SmtpName");
                SmtpName = snml[0].InnerText;
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList ssl = root.GetElementsByTagName("SmtpSSL");
                // Lowercased because SaveSettings writes bool.ToString(), which gives "True" or
                // "False". XmlConvert.ToBoolean accepts only "true", "false", "1" and "0".
                SmtpSSL = XmlConvert.ToBoolean(ssl[0].InnerText.ToLower());
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList slnl = root.GetElementsByTagName("SmtpLogin");
                SmtpLogin = XmlConvert.ToBoolean(slnl[0].InnerText.ToLower());
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList suserl = root.GetElementsByTagName("SmtpUser");
                SmtpUser = suserl[0].InnerText;
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList spwl = root.GetElementsByTagName("SmtpPW");
                SmtpPW = c.Decrypt(spwl[0].InnerText);
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList ssaul = root.GetElementsByTagName("SmtpSendAsUser");
                SmtpSendAsUser = XmlConvert.ToBoolean(ssaul[0].InnerText.ToLower());
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }
            try
            {
                XmlNodeList ssccu = root.GetElementsByTagName("SmtpUserCC");
                // The raw flag is stored as read; the getter applies the SmtpSendAsUser condition
                // afterwards.
                SmtpUserCC = XmlConvert.ToBoolean(ssccu[0].InnerText.ToLower());
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }

            // load Intervalls
            try
            {
                XmlNodeList sis = root.GetElementsByTagName("ShortInterval");
                ShortInterval = XmlConvert.ToInt32(sis[0].InnerText);
            }
            catch (Exception) { Console.WriteLine("ERROR: loading intervall settings"); }

            try
            {
                // Both elements must exist and parse. If either fails, the catch runs before the
                // assignment and LongInterval keeps its earlier value.
                XmlNodeList lish = root.GetElementsByTagName("LongIntervalHour");
                XmlNodeList lism = root.GetElementsByTagName("LongIntervalMinute");

                int hour = XmlConvert.ToInt32(lish[0].InnerText);
                int minute = XmlConvert.ToInt32(lism[0].InnerText);
                LongInterval = new TimeOfDay { Hour = hour, Minute = minute };
            }
            catch (Exception) { Console.WriteLine("ERROR: loading intervall settings"); }

            try
            {
                XmlNodeList wawiInt = root.GetElementsByTagName("WawiSyncInterval");
                WawiSyncInterval = XmlConvert.ToInt32(wawiInt[0].InnerText);
            }
            catch (Exception) { Console.WriteLine("ERROR: loading wawi intervall settings"); }

            // load notification admin email
           
            try
            {
                XmlNodeList l = root.GetElementsByTagName("AdminMail");
                AdminMail = l[0].InnerText;
            }
            catch (Exception) { Console.WriteLine("ERROR: loading smtp settings"); }

            // load import directory
            try
            {
                XmlNodeList l = root.GetElementsByTagName("ImportDir");
                ImportDir = l[0].InnerText;
            }
            catch (Exception) { Console.WriteLine("ERROR: loading import dir"); }
        }

        /// <summary>
        /// Builds a new document from the current properties and replaces the whole file, so
        /// entries in the old file are not carried over.
        /// </summary>
        public void SaveSettings()
        {
            //Filepath
            string filePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"EvroLor Solutions\Zeiterfassung\SyncSettings.xml");
            // Same remote-path precedence as LoadSettings, but without the check for a file beside
            // the executable. The file is written either to the remote path or to the common
            // application data path.
            var remoteSettings = RemoteSettingsPath.Instance.path;

            if (remoteSettings != null)
            {
                filePath = remoteSettings;
            }
            else
            {
                filePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"EvroLor Solutions\Zeiterfassung\SyncSettings.xml");
            }

            // The root is named Settings. LoadSettings only looks up child element names, not the
            // root name.
            XmlDocument doc = new XmlDocument();
            XmlDeclaration xmldecl;
            xmldecl = doc.CreateXmlDeclaration("1.0", "utf-8", null);
            doc.AppendChild(xmldecl);
            doc.AppendChild(doc.CreateElement("Settings"));

            XmlElement root = doc.DocumentElement;
            Cryptor c = new Cryptor();

            // save lcid
            try
            {
                XmlElement lci = doc.CreateElement("LCID");
                lci.InnerText = LCID.ToString();
                root.AppendChild(lci);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving language settings"); }

            // save connectionstring
            try
            {
                XmlElement csl = doc.CreateElement("ConnectionString");
                // Uses the same Cryptor as the Decrypt calls in LoadSettings, so the three
                // encrypted entries must stay matched between the two methods.
                csl.InnerText = c.Encrypt(ConnectionString);
                root.AppendChild(csl);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving ConnectionString"); }

            // save connectionstring wawi
            try
            {
                XmlElement csl = doc.CreateElement("WawiConnectionString");
                csl.InnerText = c.Encrypt(WawiConnectionString);
                root.AppendChild(csl);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving WawiConnectionString"); }


            // save Smtp Infos
            try
            {
                XmlElement ssvr = doc.CreateElement("SmtpServer");
                ssvr.InnerText = SmtpServer;
                root.AppendChild(ssvr);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement sport = doc.CreateElement("SmtpPort");
                sport.InnerText = SmtpPort.ToString();
                root.AppendChild(sport);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement smil = doc.CreateElement("SmtpMail");
                smil.InnerText = SmtpMail;
                root.AppendChild(smil);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement snm = doc.CreateElement("SmtpName");
                snm.InnerText = SmtpName;
                root.AppendChild(snm);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement ssl = doc.CreateElement("SmtpSSL");
                // The capitalised "True"/"False" written here is why LoadSettings lowercases
                // boolean values before parsing.
                ssl.InnerText = SmtpSSL.ToString();
                root.AppendChild(ssl);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement slgn = doc.CreateElement("SmtpLogin");
                slgn.InnerText = SmtpLogin.ToString();
                root.AppendChild(slgn);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement suser = doc.CreateElement("SmtpUser");
                suser.InnerText = SmtpUser;
                root.AppendChild(suser);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement spw = doc.CreateElement("SmtpPW");
                spw.InnerText = c.Encrypt(SmtpPW);
                root.AppendChild(spw);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving ConnectionString"); }
            try
            {
                XmlElement ssau = doc.CreateElement("SmtpSendAsUser");
                ssau.InnerText = SmtpSendAsUser.ToString();
                root.AppendChild(ssau);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }
            try
            {
                XmlElement sscc = doc.CreateElement("SmtpUserCC");
                sscc.InnerText = SmtpUserCC.ToString();
                root.AppendChild(sscc);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }

            // save Intervalls
            try
            {
                XmlElement sint = doc.CreateElement("ShortInterval");
                sint.InnerText = ShortInterval.ToString();
                root.AppendChild(sint);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving intervall settings"); }
            try
            {
                // If LongInterval is null, reading Hour throws before anything is appended.
                // Neither interval element is then written, and a later load leaves LongInterval
                // null.
                XmlElement lih = doc.CreateElement("LongIntervalHour");
                lih.InnerText = LongInterval.Hour.ToString();
                root.AppendChild(lih);

                XmlElement lim = doc.CreateElement("LongIntervalMinute");
                lim.InnerText = LongInterval.Minute.ToString();
                root.AppendChild(lim);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving intervall settings"); }
            try
            {
                XmlElement winterv = doc.CreateElement("WawiSyncInterval");
                winterv.InnerText = this.WawiSyncInterval.ToString();
                root.AppendChild(winterv);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving wawi intervall settings"); }
            

            // save  notification admin email 
            try
            {
                XmlElement adminmail = doc.CreateElement("AdminMail");
                adminmail.InnerText = AdminMail;
                root.AppendChild(adminmail);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving SMTP settings"); }

            // save import directory
            try
            {
                XmlElement l = doc.CreateElement("ImportDir");
                l.InnerText = ImportDir;
                root.AppendChild(l);
            }
            catch (Exception) { Console.WriteLine("ERROR: saving ImportDir"); }

            // Not inside a try block, so a write failure such as a missing directory or no write
            // access propagates to the caller.
            doc.Save(filePath);
        }

    }

    /// <summary>
    /// Holds the hour and minute of LongInterval; no range is checked, so any integers read from
    /// the file are accepted.
    /// </summary>
    public class TimeOfDay
    {
        public int Hour { get; set; }
        public int Minute { get; set; }
    }
}
