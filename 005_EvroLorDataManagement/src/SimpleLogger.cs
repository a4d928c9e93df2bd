/*
 * Appends text lines to log files split by log type and by day, and builds messages joined with
 * semicolons. Each write works out a file name from the log type and today's date under LogPath.
 * It then opens that file for append, writes one line and closes it, so no file handle stays open
 * between calls. Any exception while writing is swallowed, so a failed write is lost without
 * notice.
 */
using System;
using System.IO;
using System.Linq;

namespace EvroLor.DataManagement
{
    public class SimpleLogger
    {
        const string _logSeparator = ";";
        string _logPath;
        string _timePattern;

        #region Properties ***********************************************************

        public string LogPath
        {
            get { return _logPath; }
            set { _logPath = value; }
        }

        #endregion

        #region Constructors *********************************************************

        public SimpleLogger(string logPath)
        {
            _timePattern = @"HH:mm:ss.ffffff";
            _logPath = logPath;
        }

        #endregion

        public void WriteEntry(SimpleLogType type, string msg, bool withTimestamp = true)
        {
            StreamWriter sw = null;
            // With the timestamp, a line reads like 14:03:07.123456:msg. The date is not in the
            // line because it is in the file name.
            string writeMsg = (withTimestamp ? DateTime.Now.ToString(_timePattern) + ":" : string.Empty);
            try
            {
                sw = File.AppendText(GetLogFileFullName(type));
                sw.WriteLine(writeMsg + msg);
                sw.Close();
            }
            catch (Exception)
            {
                if(sw != null)
                    sw.Close();
                return;
            }
        }

        public void WriteEntries(SimpleLogType type, params object[] parameters)
        {
            string msg = string.Empty;
            if (parameters == null || parameters.Count() == 0)
                msg = string.Empty;
            else
            {
                foreach (object param in parameters)
                {
                    // Every value, the last one included, is followed by the separator, and null
                    // is written as empty, so (1, null, "x") gives 1;;x;.
                    msg += (param == null ? string.Empty : param.ToString()) + _logSeparator;
                }
            }
            WriteEntry(type, msg);
        }
        public string GetMsg(params object[] parameters)
        {
            string msg = string.Empty;
            if (parameters == null || parameters.Count() == 0)
                msg = string.Empty;
            else
            {
                foreach (object param in parameters)
                {
                    msg += (param == null ? string.Empty : param.ToString()) + _logSeparator;
                }
            }
            return msg;
        }

        public void Trace(string msg)
        {
            WriteEntry(SimpleLogType.TRACE, msg);
        }

        public void Error(string msg)
        {
            WriteEntry(SimpleLogType.ERR, msg);
        }

        public void Info(string msg)
        {
            // Info lines carry no timestamp, unlike Trace and Error lines.
            WriteEntry(SimpleLogType.INFO, msg, false);
        }
        private string GetFileNameByType(SimpleLogType type)
        {
            // Names take the form _TYPE-log-yyyy-MM-dd.txt, so a new file starts on each calendar
            // day of local time.
            string fileName = "-log-" + DateTime.Now.ToString("yyyy-MM-dd") + ".txt";
            return "_" + type.ToString() + fileName;
        }

        private string GetLogFileFullName(SimpleLogType type)
        {
            return Path.Combine(LogPath, GetFileNameByType(type)); 
        }
        /// <summary>
        /// Only the file for today's date is checked, not files from earlier days.
        /// </summary>
        public bool LogFileExists(SimpleLogType type)
        {
            return File.Exists(GetLogFileFullName(type));
        }
    }
    public enum SimpleLogType
    {
        TRACE = 0,
        INFO = 1,
        ERR = 2
    }
}
