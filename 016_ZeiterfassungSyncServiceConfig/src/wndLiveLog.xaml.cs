/*
 * Follows the most recently written file in the application's Log folder and shows lines appended
 * to it live in this window. When the window loads, a background worker opens that file, notes its
 * current length and polls every 100 ms. When the length changes, it seeks to the noted offset,
 * reads the new lines and appends each one to the text box on the UI thread. Closing the window
 * requests cancellation, which ends the polling loop.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;

namespace Zeiterfassung.SyncServiceConfig
{
    /// <summary>
    /// Interaction logic for wndLiveLog.xaml
    /// </summary>
    public partial class wndLiveLog : Window
    {
        /// <summary>
        /// Used only in Window_Loaded to append the version text to the window title.
        /// </summary>
        private MainWindow mainWindow;

        private BackgroundWorker bgLogReader;
        private long lastPos = 0;

        public wndLiveLog()
        {
            InitializeComponent();
            this.mainWindow = Application.Current.MainWindow as MainWindow;

            bgLogReader = new BackgroundWorker();
            bgLogReader.DoWork += bgLogReader_DoWork;
            bgLogReader.RunWorkerCompleted += bgLogReader_RunWorkerCompleted;
            bgLogReader.WorkerSupportsCancellation = true;
            // Cancellation is cooperative: the worker stops only when its loop next checks
            // CancellationPending.
            this.Closed += (s, args) => bgLogReader.CancelAsync();
        }

        private void bgLogReader_DoWork(object sender, DoWorkEventArgs e)
        {

            var logDir = new DirectoryInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log"));

            if (!logDir.Exists)
                return;

            // Only the newest file at start is followed; a log file created later while the window
            // is open is not picked up.
            var file = logDir.GetFiles().OrderByDescending(f=>f.LastWriteTime).FirstOrDefault();

            if (file == null)
                return;

            // FileShare.ReadWrite lets the file be opened while another process still holds it
            // open for writing.
            using (var reader = new StreamReader(new FileStream(file.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                // Starting at the current length skips existing content, so a 5000-byte file shows
                // nothing until it grows past 5000 bytes.
                long lastMaxOffset = reader.BaseStream.Length;


                while (!bgLogReader.CancellationPending)
                {
                    Thread.Sleep(100);
                
                    if (reader.BaseStream.Length != lastMaxOffset)
                    {
                        // Seek to the last max offset
                        reader.BaseStream.Seek(lastMaxOffset, SeekOrigin.Begin);
                       
                        // read out of the file until the EOF
                        String line = "";

                        while ((line = reader.ReadLine()) != null)
                        {
                            // write to the log
                            Console.WriteLine(line);
                            // The text box belongs to the UI thread, so each line goes through
                            // Dispatcher.Invoke, which blocks the worker until the append is done.
                            Dispatcher.Invoke(new Action(() => { txtLog.Text = txtLog.Text + line + "\r\n"; }));
                        }


                        // update the last max offset
                        lastMaxOffset = reader.BaseStream.Position;

                    }
                }
            }
        }


        private void bgLogReader_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            var status = e.Error == null ? e.Result as SyncServiceStatus : null;
        
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            this.Title += " " + mainWindow.titleVersion;

            // Polling starts only after loading, so txtLog exists before any dispatched append.
            bgLogReader.RunWorkerAsync();
        }


    }
}
