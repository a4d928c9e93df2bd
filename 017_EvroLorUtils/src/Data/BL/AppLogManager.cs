using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// The application log. Every call appends one entry to a daily text file in the "Log"
    /// folder beside the running program, e.g. "Log/AppLog-2024-05-01.txt"; the sync config
    /// tool's live log follows the newest file there. A line reads
    /// "2024-05-01 14:03:07.123;INFO;ZeiterfassungDesktop;1.2.3;message". Logging never throws
    /// into the caller: an entry that cannot be written is lost.
    /// </summary>
    public static class AppLogManager
    {
        private const string LogFolderName = "Log";
        private const string LogSeparator = ";";

        private static readonly object _lock = new object();

        /// <summary>
        /// The module written for calls that pass no module (or None/Undefined).
        /// </summary>
        public static LogAppModul AppModul { get; set; }

        /// <summary>
        /// The program version written into every line, e.g. "1.2.3".
        /// </summary>
        public static string Version { get; set; }

        /// <summary>
        /// Start of the current log session: set when the log is first used and again by
        /// ResetToLogOut. Callers log the time elapsed since then.
        /// </summary>
        public static DateTime timeSTamp = DateTime.Now;

        #region Error

        public static void Error(Exception ex)
        {
            Error(ex, null, LogAppModul.None);
        }

        public static void Error(Exception ex, LogAppModul modul)
        {
            Error(ex, null, modul);
        }

        public static void Error(Exception ex, string message, LogAppModul modul = LogAppModul.None)
        {
            Write("ERROR", modul, FormatException(ex, message));
        }

        public static void Error(string message, LogAppModul modul = LogAppModul.None)
        {
            Write("ERROR", modul, message);
        }

        #endregion

        public static void Important(string message, LogAppModul modul = LogAppModul.None)
        {
            Write("IMPORTANT", modul, message);
        }

        public static void Info(string message, LogAppModul modul = LogAppModul.None)
        {
            Write("INFO", modul, message);
        }

        public static void Extended(string message, LogAppModul modul)
        {
            Write("EXTENDED", modul, message);
        }

        public static void Debug(string message, LogAppModul modul)
        {
            Write("DEBUG", modul, message);
        }

        /// <summary>
        /// Called on log-off and on a new connection: the next entries start a new session.
        /// </summary>
        public static void ResetToLogOut()
        {
            timeSTamp = DateTime.Now;
        }

        /// <summary>
        /// Opens the newest log file with the program the system associates with it.
        /// </summary>
        public static void ShowLogFile()
        {
            try
            {
                var logDir = new DirectoryInfo(LogFolder);
                if (!logDir.Exists)
                    return;

                var file = logDir.GetFiles().OrderByDescending(f => f.LastWriteTime).FirstOrDefault();
                if (file != null)
                    Process.Start(file.FullName);
            }
            catch (Exception)
            {
            }
        }

        private static string LogFolder
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LogFolderName); }
        }

        private static string FormatException(Exception ex, string message)
        {
            var sb = new StringBuilder();

            if (!string.IsNullOrEmpty(message))
                sb.Append(message).Append(LogSeparator);

            // The inner exceptions follow their outer one, each with type, message and stack.
            for (Exception e = ex; e != null; e = e.InnerException)
            {
                if (e != ex)
                    sb.Append(Environment.NewLine).Append("  Inner: ");
                sb.Append(e.GetType().FullName).Append(": ").Append(e.Message);
                if (!string.IsNullOrEmpty(e.StackTrace))
                    sb.Append(Environment.NewLine).Append(e.StackTrace);
            }

            return sb.ToString();
        }

        private static void Write(string level, LogAppModul modul, string message)
        {
            if (modul == LogAppModul.None || modul == LogAppModul.Undefined)
                modul = AppModul;

            DateTime now = DateTime.Now;
            string line = now.ToString("yyyy-MM-dd HH:mm:ss.fff") + LogSeparator
                + level + LogSeparator
                + modul + LogSeparator
                + (Version ?? string.Empty) + LogSeparator
                + message;

            try
            {
                lock (_lock)
                {
                    Directory.CreateDirectory(LogFolder);
                    string fileName = Path.Combine(LogFolder, "AppLog-" + now.ToString("yyyy-MM-dd") + ".txt");

                    // ReadWrite sharing lets a reader follow the file while it is written.
                    using (var stream = new FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                    using (var writer = new StreamWriter(stream, new UTF8Encoding(false)))
                    {
                        writer.WriteLine(line);
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
