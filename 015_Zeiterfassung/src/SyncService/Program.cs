using System;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using Evrolor.Common;
using Zeiterfassung.SyncService.Common;

namespace Zeiterfassung.SyncService
{
    /// <summary>
    /// Start of the sync service.
    ///   Zeiterfassung.SyncService.exe [--console] [--settings FILE]
    /// Without --console it runs as a service (ServiceBase; on Mono under mono-service). With
    /// --console it runs in the console until Ctrl+C or the end of its standard input, its log lines
    /// shown there too. --settings reads the settings from FILE instead of SyncSettings.xml beside
    /// the program or under CommonApplicationData\EvroLor Solutions\Zeiterfassung.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            bool console = false;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--console")
                    console = true;
                else if (args[i] == "--settings" && i + 1 < args.Length)
                    RemoteSettingsPath.Instance.path = Path.GetFullPath(args[++i]);
                else
                {
                    Console.Error.WriteLine("usage: Zeiterfassung.SyncService.exe [--console] [--settings FILE]");
                    return 2;
                }
            }

            ZeiterfassungSyncService service = new ZeiterfassungSyncService();
            if (!console)
            {
                ServiceBase.Run(service);
                return 0;
            }

            AppLogLoggerFactoryAdapter.EchoToConsole = true;
            try
            {
                service.StartService();
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("Start failed: " + ex.Message);
                return 1;
            }

            ManualResetEvent stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (sender, e) =>
            {
                e.Cancel = true;
                stop.Set();
            };
            Thread input = new Thread(() =>
            {
                while (Console.In.ReadLine() != null)
                {
                }
                stop.Set();
            });
            input.IsBackground = true;
            input.Start();

            Console.WriteLine("Running; Ctrl+C or the end of input stops it.");
            stop.WaitOne();
            service.StopService();
            return 0;
        }
    }
}
