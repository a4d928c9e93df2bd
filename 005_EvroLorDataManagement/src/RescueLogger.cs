/*
 * Gives the whole process one shared SimpleLogger through static methods, so callers need no
 * instance. WriteEntry, WriteEntries and GetMsg forward to it, while Trace, Error and Info have
 * empty bodies and write nothing.
 */
using System.IO;

namespace EvroLor.DataManagement
{
    public static class RescueLogger
    {
        static SimpleLogger _log;

        static RescueLogger()
        {
            // Log files go in the folder that holds the executing assembly, and this is set once
            // for the process.
            _log = new SimpleLogger(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location));
        }

        public static void WriteEntry(SimpleLogType type, string msg, bool withTimestamp = true)
        {
            _log.WriteEntry(type, msg, withTimestamp);
        }

        public static void WriteEntries(SimpleLogType type, params object[] parameters)
        {
            _log.WriteEntries(type, parameters);
        }

        public static string GetMsg(params object[] parameters)
        {
            return _log.GetMsg(parameters);
        }
        public static void Trace(string msg)
        {
        }
        public static void Error(string msg)
        {
        }
        public static void Info(string msg)
        {
        }
    }
}
