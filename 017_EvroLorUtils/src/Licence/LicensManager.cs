using System;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using EvroLor.Common;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Data.DAL;
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.Zip;

namespace EvroLor.Utils.Licence
{
    /// <summary>
    /// The licence of the running program. It is read on first use from the License table of the
    /// database that Contect.ConnectionString names, the same way AbsenceManager.LoadModules
    /// reads it: every row's licData is a zip archive, the entries whose name contains "lic.mu"
    /// are joined, read as ASCII and decrypted with the Cryptor; the last row with text wins.
    /// Without a row, or when the data cannot be read or parsed, the built-in demo licence
    /// applies (see License). Nothing here writes a licence.
    /// </summary>
    public static class LicensManager
    {
        private const string LicenceEntryName = "lic.mu";

        private static readonly object _lock = new object();
        private static License _activeLicense;

        /// <summary>The product of the running program; set at start by the instance managers.</summary>
        public static ProduktList ActiveApplication { get; set; }

        /// <summary>The licence, read from the database on first use.</summary>
        public static License ActiveLicense
        {
            get
            {
                lock (_lock)
                {
                    if (_activeLicense == null)
                        _activeLicense = LoadLicense();
                    return _activeLicense;
                }
            }
        }

        /// <summary>Drops the licence read so far; the next use reads it again (after a connection change).</summary>
        public static void ResetLicense()
        {
            lock (_lock)
            {
                _activeLicense = null;
            }
        }

        /// <summary>
        /// True when no licence object could be had. The licence is read first, and a missing or
        /// unreadable licence gives the demo licence, so the answer is false once reading ran.
        /// </summary>
        public static bool IsLicenceNull()
        {
            return ActiveLicense == null;
        }

        /// <summary>
        /// The validity limit of the demo licence. A demo does not start anew: the limit is the
        /// built-in demo limit whatever key is asked for, and a reset does not move it.
        /// </summary>
        public static DateTime GetDemoValidityLimit(string key, bool isReset)
        {
            return new LicenseModule().ValidityLimit;
        }

        private static License LoadLicense()
        {
            try
            {
                string text = DownloadLicenceText();
                return string.IsNullOrEmpty(text) ? new License() : new License(text);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "Licence could not be read; the demo licence applies.");
                return new License();
            }
        }

        private static string DownloadLicenceText()
        {
            string licenceText = string.Empty;

            using (var connection = new SqlConnection(Contect.ConnectionString))
            using (var command = new SqlCommand("SELECT licData FROM License", connection))
            {
                connection.Open();
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        if (reader.IsDBNull(0))
                            continue;

                        var zipFile = (byte[])reader[0];
                        string text = ReadLicenceEntries(zipFile);
                        if (!string.IsNullOrEmpty(text))
                            licenceText = new Cryptor().Decrypt(text);
                    }
                }
            }

            return licenceText;
        }

        /// <summary>The "lic.mu" entries of the archive, one after the other, as ASCII text.</summary>
        private static string ReadLicenceEntries(byte[] zipFile)
        {
            using (var input = new ZipInputStream(new MemoryStream(zipFile)))
            using (var output = new MemoryStream())
            {
                var buffer = new byte[4097];
                ZipEntry entry = input.GetNextEntry();
                while (entry != null)
                {
                    if (entry.Name.Contains(LicenceEntryName))
                        StreamUtils.Copy(input, output, buffer);
                    entry = input.GetNextEntry();
                }

                return Encoding.ASCII.GetString(output.ToArray());
            }
        }
    }
}
