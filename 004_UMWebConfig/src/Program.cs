using System;
using System.Windows.Forms;

namespace UMWebConfig
{
    static class Program
    {
        /// <summary>
        /// The wizard runs from a subfolder of the web site; MainForm finds the site's web.config
        /// in the parent folder.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new MainForm());
        }
    }
}
