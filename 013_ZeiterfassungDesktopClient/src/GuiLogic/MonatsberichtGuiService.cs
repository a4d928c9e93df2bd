using System.IO;
using System.Windows;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils;

namespace Zeiterfassung.DesktopClient.GuiLogic
{
    /// <summary>
    /// The PDF of an employee's month report (account statement), from the evaluations and the
    /// month-closing dialog.
    /// </summary>
    public static class MonatsberichtGuiService
    {
        /// <summary>
        /// Has the logic layer write the month report of the parameter's employee and month as a
        /// PDF. With a folder the file is copied there under the employee's name and month (the
        /// department export), else the temporary file is kept. Returns the path, or null when no
        /// file came back.
        /// </summary>
        public static string PDFMonatsberichtGenerieren(AuswertungMonatsberichtParameter parameter, bool isZuschlagAktiv, string folderName)
        {
            StringHashMap hash = SingletonBusinessFacade.Instance.GetMonatsberichtPdfPfad(parameter, isZuschlagAktiv);
            if (!hash.ContainsKey("tempPath"))
                return null;
            string tempPath = (string)hash.Value("tempPath");
            if (string.IsNullOrEmpty(folderName) || !File.Exists(tempPath))
                return tempPath;

            MainWindow mainWindow = (MainWindow)Application.Current.MainWindow;
            string fileName = mainWindow.GetResourceString("DialogSaveFileFilename") + " " + parameter.mitarbeiter.FullName + " "
                + parameter.Monat.ToString(mainWindow.GetResourceString("DialogSavefileFilenameMonatFormat")) + ".pdf";
            foreach (char c in Path.GetInvalidFileNameChars())
                fileName = fileName.Replace(c, '_');
            string fullFile = Path.Combine(folderName, fileName);
            File.Copy(tempPath, fullFile, true);
            File.Delete(tempPath);
            return fullFile;
        }

        /// <summary>Opens the PDF with the program the system has for it.</summary>
        public static void PDFMonatsberichtOeffnen(string path)
        {
            if (!string.IsNullOrEmpty(path) && File.Exists(path))
                FileUtil.DefaultLaunch(path);
        }
    }
}
