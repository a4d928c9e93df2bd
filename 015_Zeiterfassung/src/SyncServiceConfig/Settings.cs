/*
 * Keeps one shared set of sync-service options, read from and written to an XML file whose root
 * element is Settings. The Instance getter builds the object on first access and immediately calls
 * LoadSettings, so every later caller sees the values loaded then plus any changes made through
 * the setters. LoadSettings and SaveSettings handle one element per guarded block. They pass the
 * two connection strings and the SMTP password through Cryptor's Decrypt on load and Encrypt on
 * save. A failing element is reported on the console and skipped, so the remaining elements still
 * load or save.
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
		/// Created lazily by Instance; stays null until the first access.
		/// </summary>
		static Settings instance;

		/// <summary>
		/// Private, so the only way to get an object is Instance, which also loads the file.
		/// </summary>
		private Settings()
		{ }
		/// <summary>handles a singletone-instance of this class</summary>
		public static  Settings Instance
		{
			get
			{
				if (instance == null)
				{
					instance = new Settings();
					// Loading right after construction means a missing or unreadable file leaves
					// every property at its default (0, null or false) instead of making the
					// getter fail.
					instance.LoadSettings();
				}
				return instance;
			}
		}
		int lcid;
		/// <summary>stores the current lcid</summary>
		public int LCID
		{
			get { return lcid; }
			set { lcid = value; }
		}
		string connectionstring;
		/// <summary>stores the connectionstring</summary>
		public string ConnectionString
		{
			get { return connectionstring; }
			set { connectionstring = value; }
		}
		string wawiConnectionString;
		/// <summary>
		///  stores the WAWI connectionstring
		///</summary>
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
		string smtpserver;
		/// <summary>stores the smtp-server</summary>
		public string SmtpServer
		{
			get { return smtpserver; }
			set { smtpserver = value; }
		}
		int smtpport;
		/// <summary>stores the smtp-port</summary>
		public int SmtpPort
		{
			get { return smtpport; }
			set { smtpport = value; }
		}
		string smtpmail;
		/// <summary>stores the sender email address</summary>
		public string SmtpMail
		{
			get { return smtpmail; }
			set { smtpmail = value; }
		}
		string smtpname;
		/// <summary>stores the sender name</summary>
		public string SmtpName
		{
			get { return smtpname; }
			set { smtpname = value; }
		}
		bool smtpssl;
		/// <summary>stores the smpt-ssl-setting</summary>
		public bool SmtpSSL
		{
			get { return smtpssl; }
			set { smtpssl = value; }
		}
		bool smtplogin;
		/// <summary>stores the  smpt-authentication-type</summary>
		public bool SmtpLogin
		{
			get { return smtplogin; }
			set { smtplogin = value; }
		}
		string smtpuser;
		/// <summary>stores the smtp-username</summary>
		public string SmtpUser
		{
			get { return smtpuser; }
			set { smtpuser = value; }
		}
		string smtppw;
		/// <summary>store the smtp-password</summary>
		public string SmtpPW
		{
			get { return smtppw; }
			set { smtppw = value; }
		}

        bool smtpSendAsUser;
        /// <summary>stores, if an the mail should be send as as the user which asked for password by email</summary>
        public bool SmtpSendAsUser
        {
            get { return smtpSendAsUser; }
            set { smtpSendAsUser = value; }
        }

        bool smtpUserCC;
        /// <summary>Get or sets a value, if the user gets a cc if we send a mail as user</summary>
        public bool SmtpUserCC
        {
            // Returns true only when both flags are set: a stored true with SmtpSendAsUser false
            // reads as false. SaveSettings writes this combined value, so in that case False is
            // what reaches the file.
            get { return smtpUserCC && smtpSendAsUser; }
            set
            {
                smtpUserCC = value;
            }
        }
        /// <summary>Get or sets the short sync interval in minutes.</summary>
        public int ShortInterval
        {
            get { return shortinterval; }
            set { shortinterval = value; }
        }

        int shortinterval;
        /// <summary>Get or sets the Wawi sync interval in minutes.</summary>
        public int WawiSyncInterval
        {
            get { return wawiSyncInterval; }
            set { wawiSyncInterval = value; }
        }
        /// <summary>Get or sets the long sync interval time.</summary>
        public TimeOfDay LongInterval
        {
            get { return longinterval; }
            set { longinterval = value; }
        }

        public string AdminMail { get; set; }

		int wawiSyncInterval;
		TimeOfDay longinterval;
        /// <summary>Get or sets the import directory.</summary>
        public string ImportDir { get; set; }


		/// <summary>
		/// Fills the properties from the settings file. Each element that is found overwrites the
		/// current value, while a missing or unparsable one leaves that property as it was, so
		/// calling this again re-reads only what the file provides.
		/// </summary>
		public void LoadSettings()
		{
			string settingsFile = "";
			string remotePath = RemoteSettingsPath.Instance.path;
			// A non-null remote path wins outright. Otherwise a SyncSettings.xml beside the
			// executable takes precedence over the default one under CommonApplicationData.
			if (remotePath != null)
				settingsFile = remotePath;
			else
			{
                settingsFile = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData),"EvroLor Solutions", "Zeiterfassung", "SyncSettings.xml");
				string localFile = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory,"SyncSettings.xml");
				if (System.IO.File.Exists(localFile))
					settingsFile = localFile;
			}
			XmlElement root = null;
			try
			{
				XmlDocument doc = new XmlDocument();
				// Clearing the resolver stops the document from fetching external DTDs or entities
				// it references.
				doc.XmlResolver = null;
				doc.Load(settingsFile);
				root = doc.DocumentElement;
			}
			catch (Exception)
			{
				// Any load or parse failure, including a missing file, returns without a message
				// and without changing any property.
				return;
			}
			Cryptor cryptor = new Cryptor();
			try
			{
				// GetElementsByTagName searches all descendants and [0] takes the first match.
				// When the element is absent the indexer yields null, and the resulting exception
				// lands in this block's catch, so each setting fails on its own.
				XmlNodeList lcidnode = root.GetElementsByTagName("LCID");
				LCID = XmlConvert.ToInt32(lcidnode[0].InnerText);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading language settings");
			}
			try
			{
				XmlNodeList cstring = root.GetElementsByTagName("ConnectionString");
				// Decrypt has to accept what Encrypt wrote in SaveSettings; text it cannot handle
				// leaves ConnectionString unchanged.
				ConnectionString = cryptor.Decrypt(cstring[0].InnerText);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: load ConnectionString");
			}

			try
			{
				XmlNodeList cstring = root.GetElementsByTagName("WawiConnectionString");
				WawiConnectionString = cryptor.Decrypt(cstring[0].InnerText);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: load WawiConnectionString");
			}

			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpServer");
				SmtpServer = smtpsettings[0].InnerText;
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpPort");
				SmtpPort = XmlConvert.ToInt32(smtpsettings[0].InnerText);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpMail");
				SmtpMail = smtpsettings[0].InnerText;
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpName");
				SmtpName = smtpsettings[0].InnerText;
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpSSL");
				// SaveSettings writes bool.ToString, which gives True or False, while
				// XmlConvert.ToBoolean accepts only lowercase true/false or 1/0. Lowering the text
				// first makes a saved True load as true.
				SmtpSSL = XmlConvert.ToBoolean(smtpsettings[0].InnerText.ToLower());
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpLogin");
				SmtpLogin = XmlConvert.ToBoolean(smtpsettings[0].InnerText.ToLower());
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpUser");
				SmtpUser = smtpsettings[0].InnerText;
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
			try
			{
				XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpPW");
				// Goes through Cryptor like the connection strings; the other SMTP text values are
				// read as plain text.
				SmtpPW = cryptor.Decrypt(smtpsettings[0].InnerText);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}
            try
            {
                XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpSendAsUser");
                SmtpSendAsUser = XmlConvert.ToBoolean(smtpsettings[0].InnerText.ToLower());
            }
            catch (Exception)
            {
                Console.WriteLine("ERROR: loading smtp settings");
            }
            try
            {
                XmlNodeList smtpsettings = root.GetElementsByTagName("SmtpUserCC");
                // The setter stores the raw flag and the getter combines it with SmtpSendAsUser,
                // so the order of these two blocks does not matter.
                SmtpUserCC = XmlConvert.ToBoolean(smtpsettings[0].InnerText.ToLower());
            }
            catch (Exception)
            {
                Console.WriteLine("ERROR: loading smtp settings");
            }
			try
			{
				XmlNodeList intervalsettings = root.GetElementsByTagName("ShortInterval");
				// No range check is made on intervals, so zero or negative values load exactly as
				// written.
				ShortInterval = XmlConvert.ToInt32(intervalsettings[0].InnerText);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading intervall settings");
			}
			try
			{
				// Both parts must parse before LongInterval is replaced. If either part is missing
				// or bad, the property keeps its previous value, which is null on a fresh
				// instance. No range check is made, so hour 25 and minute 70 are accepted as
				// given.
				int hour = XmlConvert.ToInt32(root.GetElementsByTagName("LongIntervalHour")[0].InnerText);
				int min = XmlConvert.ToInt32(root.GetElementsByTagName("LongIntervalMinute")[0].InnerText);
				LongInterval = new TimeOfDay() { Hour = hour, Minute = min };
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading intervall settings");
			}
			try
			{
				XmlNodeList intervalsettings = root.GetElementsByTagName("WawiSyncInterval");
				WawiSyncInterval = XmlConvert.ToInt32(intervalsettings[0].InnerText);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading wawi intervall settings");
			}
			try
			{
				XmlNodeList admin = root.GetElementsByTagName("AdminMail");
				AdminMail = admin[0].InnerText;
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: loading smtp settings");
			}

            try
            {
                XmlNodeList idir = root.GetElementsByTagName("ImportDir");
                ImportDir = idir[0].InnerText;
            }
            catch (Exception)
            {
                Console.WriteLine("ERROR: loading import dir");
            }
		}
		/// <summary>
		/// Writes every property into a new document and overwrites the target file. Only the
		/// remote path or the CommonApplicationData file is written, never the file beside the
		/// executable, so LoadSettings keeps reading a local copy whenever one exists.
		/// </summary>
		public void SaveSettings()
		{
			string settingsFile = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData),"EvroLor Solutions", "Zeiterfassung", "SyncSettings.xml");
			string remotePath = RemoteSettingsPath.Instance.path;
			// Same remote-path rule as LoadSettings.
			if (remotePath != null)
				settingsFile = remotePath;
			else
			{
                settingsFile = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "EvroLor Solutions", "Zeiterfassung", "SyncSettings.xml");
			}
			XmlDocument doc = new XmlDocument();
			// Element order below only affects how the file reads, since LoadSettings looks
			// elements up by name.
			XmlDeclaration decl = doc.CreateXmlDeclaration("1.0", "utf-8", null);
			doc.AppendChild(decl);
			doc.AppendChild(doc.CreateElement("Settings"));
			XmlElement root = doc.DocumentElement;
			Cryptor cryptor = new Cryptor();
			try
			{
				XmlElement lcidnode = doc.CreateElement("LCID");
				lcidnode.InnerText = LCID.ToString();
				root.AppendChild(lcidnode);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving language settings");
			}
			try
			{
				XmlElement cstring = doc.CreateElement("ConnectionString");
				// Counterpart of the Decrypt in LoadSettings. If Encrypt throws, the element is
				// omitted, and the next load leaves ConnectionString unchanged.
				cstring.InnerText = cryptor.Encrypt(ConnectionString);
				root.AppendChild(cstring);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving ConnectionString");
			}

			try
			{
				XmlElement cstring = doc.CreateElement("WawiConnectionString");
				cstring.InnerText = cryptor.Encrypt(WawiConnectionString);
				root.AppendChild(cstring);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving WawiConnectionString");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("SmtpServer");
				smtp.InnerText = SmtpServer;
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("SmtpPort");
				smtp.InnerText = SmtpPort.ToString();
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("SmtpMail");
				smtp.InnerText = SmtpMail;
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("SmtpName");
				smtp.InnerText = SmtpName;
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("SmtpSSL");
				// Writes True or False; LoadSettings lowercases the text before parsing.
				smtp.InnerText = SmtpSSL.ToString();
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("SmtpLogin");
				smtp.InnerText = SmtpLogin.ToString();
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("SmtpUser");
				smtp.InnerText = SmtpUser;
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
			try
			{
				XmlElement cstring = doc.CreateElement("SmtpPW");
				cstring.InnerText = cryptor.Encrypt(SmtpPW);
				root.AppendChild(cstring);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving ConnectionString");
			}
            try
            {
                XmlElement smtp = doc.CreateElement("SmtpSendAsUser");
                smtp.InnerText = SmtpSendAsUser.ToString();
                root.AppendChild(smtp);
            }
            catch (Exception)
            {
                Console.WriteLine("ERROR: saving SMTP settings");
            }
            try
            {
                XmlElement smtp = doc.CreateElement("SmtpUserCC");
                // Saves the combined value from the getter, not the raw field.
                smtp.InnerText = SmtpUserCC.ToString();
                root.AppendChild(smtp);
            }
            catch (Exception)
            {
                Console.WriteLine("ERROR: saving SMTP settings");
            }
			try
			{
				XmlElement ds = doc.CreateElement("ShortInterval");
				ds.InnerText = ShortInterval.ToString();
				root.AppendChild(ds);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving intervall settings");
			}
			try
			{
				XmlElement ds = doc.CreateElement("LongIntervalHour");
				// If LongInterval is null, reading Hour throws before either element is appended.
				// The file then gets neither part, and a later load keeps its previous value.
				ds.InnerText = LongInterval.Hour.ToString();
				root.AppendChild(ds);
				XmlElement ds2 = doc.CreateElement("LongIntervalMinute");
				ds2.InnerText = LongInterval.Minute.ToString();
				root.AppendChild(ds2);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving intervall settings");
			}
			try
			{
				XmlElement ds = doc.CreateElement("WawiSyncInterval");
				ds.InnerText = WawiSyncInterval.ToString();
				root.AppendChild(ds);

			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving wawi intervall settings");
			}
			try
			{
				XmlElement smtp = doc.CreateElement("AdminMail");
				smtp.InnerText = AdminMail;
				root.AppendChild(smtp);
			}
			catch (Exception)
			{
				Console.WriteLine("ERROR: saving SMTP settings");
			}
            try
            {
                XmlElement idir = doc.CreateElement("ImportDir");
                idir.InnerText = ImportDir;
                root.AppendChild(idir);
            }
            catch (Exception)
            {
                Console.WriteLine("ERROR: saving ImportDir" );
            }
			// Creates any missing folders on the path and has no effect if they already exist.
			// Errors from this call and from Save are not caught, so they reach the caller.
			System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(settingsFile));
			doc.Save(settingsFile);
		}


	}
}
