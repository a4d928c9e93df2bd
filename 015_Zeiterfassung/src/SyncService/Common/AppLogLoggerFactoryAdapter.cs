using System;
using System.Text;
using Common.Logging;
using Common.Logging.Configuration;
using Common.Logging.Simple;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.SyncService.Common
{
    /// <summary>
    /// Common.Logging adapter of the jobs (chosen in App.config): each entry goes to the
    /// application log, the daily file in the "Log" folder beside the program that the facade
    /// writes too and the config tool's live log follows. In console mode the entries are shown
    /// in the console as well.
    /// </summary>
    public class AppLogLoggerFactoryAdapter : AbstractSimpleLoggerFactoryAdapter
    {
        public static bool EchoToConsole { get; set; }

        public AppLogLoggerFactoryAdapter(NameValueCollection properties)
            : base(properties)
        {
        }

        protected override ILog CreateLogger(string name, LogLevel level, bool showLevel, bool showDateTime, bool showLogName, string dateTimeFormat)
        {
            return new AppLogLogger(name, level, showLevel, showDateTime, showLogName, dateTimeFormat);
        }

        private class AppLogLogger : AbstractSimpleLogger
        {
            public AppLogLogger(string logName, LogLevel logLevel, bool showLevel, bool showDateTime, bool showLogName, string dateTimeFormat)
                : base(logName, logLevel, showLevel, showDateTime, showLogName, dateTimeFormat)
            {
            }

            protected override void WriteInternal(LogLevel level, object message, Exception exception)
            {
                // The application log adds time, level, module and version itself.
                string name = Name.Substring(Name.LastIndexOf('.') + 1);
                string text = "[" + name + "] " + message;
                switch (level)
                {
                    case LogLevel.Error:
                    case LogLevel.Fatal:
                        if (exception != null)
                            AppLogManager.Error(exception, text);
                        else
                            AppLogManager.Error(text);
                        break;
                    case LogLevel.Warn:
                        AppLogManager.Important(text + (exception != null ? " " + exception.Message : ""));
                        break;
                    case LogLevel.Info:
                        AppLogManager.Info(text + (exception != null ? " " + exception.Message : ""));
                        break;
                    default:
                        AppLogManager.Debug(text + (exception != null ? " " + exception.Message : ""), AppLogManager.AppModul);
                        break;
                }

                if (EchoToConsole)
                {
                    StringBuilder line = new StringBuilder();
                    FormatOutput(line, level, message, exception);
                    Console.Out.WriteLine(line.ToString());
                }
            }
        }
    }
}
