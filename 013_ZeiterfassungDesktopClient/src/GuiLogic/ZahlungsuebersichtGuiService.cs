using System;
using System.ComponentModel;
using System.IO;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils;

namespace Zeiterfassung.DesktopClient.GuiLogic
{
    /// <summary>
    /// The PDF of the payments and time-off overview (WndZahlungsuebersicht).
    /// </summary>
    public static class ZahlungsuebersichtGuiService
    {
        /// <summary>
        /// Has the logic layer write the overview of the employee's entries of the kind and range
        /// as a PDF and returns its path; null when no file came back. The rows follow the list's
        /// sort column and direction (the query's order while no column was clicked).
        /// </summary>
        public static string PdfBerichtGenerieren(Mitarbeiter mitarbeiter, int ueEintragArt, DateTime? von, DateTime? bis,
            string sortColumn, ListSortDirection sortDirection, bool nurMit0Stunden)
        {
            StringHashMap hash = SingletonBusinessFacade.Instance.GetZahlungsuebersichtBerichtPdfPfad(mitarbeiter, ueEintragArt, von, bis, nurMit0Stunden, false, sortColumn, sortDirection);
            if (hash.ContainsKey("tempPath"))
                return (string)hash.Value("tempPath");
            return null;
        }

        /// <summary>Opens the PDF with the program the system has for it.</summary>
        public static void PdfBerichtOeffnen(string path)
        {
            if (!string.IsNullOrEmpty(path) && File.Exists(path))
                FileUtil.DefaultLaunch(path);
        }
    }
}
