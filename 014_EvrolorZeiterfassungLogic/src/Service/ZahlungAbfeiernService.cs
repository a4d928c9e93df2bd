/*
 * Builds the payment and time-off overview for one employee. GetPaymentsAndLeisureBalancing
 * fetches the entries from UeberstundenDB. It then gives each entry its month-closed flag and a
 * fully loaded approving user. GetZahlungsuebersichtBerichtPdfPfad can sort those entries by a
 * named CalendarEntry property, writes one Berichtsdaten row per entry through NeueZeile and adds
 * a single Metadaten header row. It registers both tables as the DataSet ZEData on the Stimulsoft
 * template Zahlungsuebersicht.mrt, renders the report and exports it as a PDF/A-3 file in the temp
 * folder. The file path and the rendered report are handed back together.
 */
using EvroLor.Utils;
using Evrolor.Common;
using Evrolor.Common.Core.Zeiterfassung.Berichte;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using Stimulsoft.Report;
using Stimulsoft.Report.Export;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class ZahlungAbfeiernService : BerichtConst
    {
        /// <summary>
        /// Column names of the Berichtsdaten table that the loaded template receives, so a renamed
        /// constant changes the name the report sees for that column.
        /// </summary>
        private const string SPALTE_IS_FREIZEITAUSGLEICH = "IsFreizeit";
        private const string SPALTE_IS_ZAHLUNG = "IsZahlung";
        private const string SPALTE_MITARBEITER = "Mitarbeitername";
        private const string SPALTE_TAG = "Tag";
        private const string SPALTE_STUNDEN = "Stunden";
        private const string SPALTE_STUNDEN_IND = "StundenIndustrie";
        private const string SPALTE_GENEHMIGER = "Genehmiger";
        private const string SPALTE_GENEHMIGT_AM = "GenehmigtAm";
        private const string SPALTE_KOMMENTAR = "GenehmigungKommentar";

        /// <summary>
        /// Returns the entries as loaded, in the order the database call delivers them. Each entry
        /// is changed in place before it is returned, so callers see the closed-month flag and the
        /// reloaded approver.
        /// </summary>
        public static ObservableCollection<CalendarEntry> GetPaymentsAndLeisureBalancing(Mitarbeiter mitarbeiter, int UeEintragArt,
                DateTime? von, DateTime? bis, bool nurMit0Stunden)
        {
            // The global ZuschlagIsAktiv setting is read on every call and passed as the last
            // argument of the database query.
            bool isHoliday=GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
            ObservableCollection<CalendarEntry> entries = UeberstundenDB.GetPaymentsAndLeisureBalancing(mitarbeiter, UeEintragArt, von, bis, nurMit0Stunden,isHoliday);

            foreach (CalendarEntry entry in entries)
            {
                // Checked per entry from its user and start date. A list that spans several months
                // can therefore mix closed and open entries.
                entry.MonatAbgeschlossen = UeberstundenService.IsMonatAbgeschlossen(entry.UserID, entry.EntryStart);
                // Replaces the change's user object with the one MitarbeiterService returns for
                // the same ID. NeueZeile later reads UserFullName from this object for the
                // Genehmiger column.
                entry.LastNonVirtualChange.ChangerUser = MitarbeiterService.GetUser(entry.LastNonVirtualChange.ChangerUser.ID);
            }

            return entries;
        }
        /// <summary>
        /// Returns a map holding the temp PDF path under "tempPath" and the rendered report under
        /// "report". Callers read these two keys. With sortColumn, the name of an entry property as
        /// the overview's list sorts by it (Tag, Art, Stunden, ...), the rows follow that order.
        /// </summary>
        public static StringHashMap GetZahlungsuebersichtBerichtPdfPfad(Mitarbeiter mitarbeiter, int ueEintragArt,
            DateTime? von, DateTime? bis, bool nurMit0Stunden, bool isSuite = false, string sortColumn = null, ListSortDirection sortDirection = ListSortDirection.Ascending)
        {
            ObservableCollection<CalendarEntry> ueberArbeitszeiten =
                GetPaymentsAndLeisureBalancing(mitarbeiter, ueEintragArt, von, bis, nurMit0Stunden);
            // A null or empty sortColumn skips sorting. A name that CalendarEntry has no public
            // property for makes GetProperty return null, which also leaves the database order.
            PropertyInfo sortProperty = string.IsNullOrEmpty(sortColumn) ? null : typeof(CalendarEntry).GetProperty(sortColumn);
            // OrderBy and OrderByDescending compare the boxed property values with the default
            // comparer and are stable. Entries with equal values, for example two on the same Tag,
            // keep their database order. A fresh ObservableCollection is built from the sorted
            // sequence.
            if (sortProperty != null)
                ueberArbeitszeiten = new ObservableCollection<CalendarEntry>(sortDirection == ListSortDirection.Descending
                    ? ueberArbeitszeiten.OrderByDescending(e => sortProperty.GetValue(e)) : ueberArbeitszeiten.OrderBy(e => sortProperty.GetValue(e)));

            Bericht designReport = new Bericht();
            const string PATH = "Zahlungsuebersicht.mrt";

            // The template file name is resolved to a full path through MonatsberichtService, so
            // this report is looked up in the same place as the monthly reports.
            string filePath = MonatsberichtService.GetBerichtePfad(PATH);

            designReport.Report.Load(filePath);

            //Werte des Reports
            DataSet datasetReport = new DataSet("ZEData");

            //Berichtsdatentabelle
            DataTable tableBerichtsdaten = new DataTable("Berichtsdaten");
            tableBerichtsdaten.Columns.Add(SPALTE_IS_FREIZEITAUSGLEICH, typeof(bool));
            tableBerichtsdaten.Columns.Add(SPALTE_IS_ZAHLUNG, typeof(bool));
            tableBerichtsdaten.Columns.Add(SPALTE_MITARBEITER, typeof(string));
            tableBerichtsdaten.Columns.Add(SPALTE_TAG, typeof(DateTime));
            tableBerichtsdaten.Columns.Add(SPALTE_STUNDEN, typeof(string));
            tableBerichtsdaten.Columns.Add(SPALTE_STUNDEN_IND, typeof(double));
            tableBerichtsdaten.Columns.Add(SPALTE_GENEHMIGER, typeof(string));
            tableBerichtsdaten.Columns.Add(SPALTE_GENEHMIGT_AM, typeof(DateTime));
            tableBerichtsdaten.Columns.Add(SPALTE_KOMMENTAR, typeof(string));

            
            foreach (CalendarEntry ueberArbzeit in ueberArbeitszeiten)
            {
                // NeueZeile only creates the row; it becomes part of the table through the
                // Rows.Add on the next line.
                DataRow berichtsdaten = NeueZeile(tableBerichtsdaten, ueberArbzeit);
                tableBerichtsdaten.Rows.Add(berichtsdaten);
            }

            datasetReport.Tables.Add(tableBerichtsdaten);
            #region Metadaten
            DataTable tableMetadaten = new DataTable("Metadaten");
            tableMetadaten.Columns.Add("BerichtVon", typeof(DateTime));
            tableMetadaten.Columns.Add("BerichtBis", typeof(DateTime));
            tableMetadaten.Columns.Add("Druckdatum", typeof(DateTime));
            tableMetadaten.Columns.Add("Mitarbeiter", typeof(string));
            tableMetadaten.Columns.Add("Firma", typeof(string));

            var row = tableMetadaten.NewRow();

            // These defaults only fill the report header. The query above received the raw
            // nullable von and bis. With no von, the header shows today minus three months; with
            // no bis, it shows today plus one month.
            var minDate = DateTime.Now.AddMonths(-3);
            if (von.HasValue)
            {
                minDate = von.Value;
            }
            row["BerichtVon"] = minDate;

            var maxDate = DateTime.Now.AddMonths(1);
            if (bis.HasValue)
            {
                maxDate = bis.Value;
            }
            row["BerichtBis"] = maxDate;
            row["Druckdatum"] = DateTime.Now;
            // The name printed is that of the user running the export, not of the employee whose
            // entries are listed.
            row["Mitarbeiter"] = MitarbeiterService.ErmittleAktuellEingeloggtenMitarbeiter().FullName;
            // The company name comes from the organisational unit with ID 0.
            row["Firma"] = SingletoneUM4.Instance.am.GetOrganisationalUnitByIDLight(0).Name;

            tableMetadaten.Rows.Add(row);

            datasetReport.Tables.Add(tableMetadaten);

            #endregion Metadaten

            // The DataSet is registered under the same name it was created with. Synchronize then
            // brings the report dictionary in line with the registered tables before compiling.
            designReport.Report.RegData("ZEData", datasetReport);
            designReport.Report.Dictionary.Synchronize();

            // The file name is fixed, so every export overwrites the same temp file. If a copy is
            // still open elsewhere, the export goes to a uniquely named temp file instead.
            string tempPath = Path.Combine(Path.GetTempPath(), "TmpZahlungsuebersicht.pdf");
            // Compile and Render must run before ExportDocument, because the export writes the
            // rendered pages.
            designReport.Report.Compile();
            designReport.Report.Render();

            StiPdfExportSettings pdfExportSettings = new StiPdfExportSettings();
            pdfExportSettings.PdfComplianceMode = StiPdfComplianceMode.PdfA3;

            //Datei darf nicht schon geöffnet sein
            tempPath = FileUtil.GetUnusedPath(tempPath);

            designReport.Report.ExportDocument(StiExportFormat.Pdf,
                tempPath,
                pdfExportSettings);

            designReport.Report.Dictionary.Synchronize();
            
            // Callers read the PDF from "tempPath". The "report" key gives them the already
            // rendered report object, so it does not have to be rendered again.
            StringHashMap paths = new StringHashMap();
            paths.Add("tempPath", tempPath);
            paths.Add("report", designReport.Report);
            return paths;
        }

        /// <summary>
        /// Maps one CalendarEntry to a new row of tableDaten without adding it, so the caller
        /// controls when and whether the row is added.
        /// </summary>
        private static DataRow NeueZeile(DataTable tableDaten, CalendarEntry eintrag)
        {
            DataRow newRow = tableDaten.NewRow();

            // Both flags are copied straight from the entry's type; one row can carry either or
            // both.
            newRow[SPALTE_IS_FREIZEITAUSGLEICH] = eintrag.Type.IsZeAbsenceDays;
            newRow[SPALTE_IS_ZAHLUNG] = eintrag.Type.IstAusZahlung;
            newRow[SPALTE_MITARBEITER] = eintrag.User.UserFullName;
            // Only the date part of the start is kept. An entry starting at 14:30 on a day shows
            // just that day.
            newRow[SPALTE_TAG] = eintrag.EntryStart.Date;
            // OverTimeMinutes is turned into a TimeSpan and formatted twice, once with the second
            // argument false for Stunden and once with it true for StundenIndustrie. For example,
            // 90 minutes becomes a TimeSpan of 1:30 before formatting.
            newRow[SPALTE_STUNDEN] = TimeSpanUtil.getTimespanFormatted(TimeSpan.FromMinutes(eintrag.OverTimeMinutes), false);
            newRow[SPALTE_STUNDEN_IND] = TimeSpanUtil.getTimespanFormatted(TimeSpan.FromMinutes(eintrag.OverTimeMinutes), true);
            newRow[SPALTE_GENEHMIGER] = eintrag.LastNonVirtualChange.ChangerUser.UserFullName;
            newRow[SPALTE_GENEHMIGT_AM] = eintrag.LastNonVirtualChange.ChangeDate;
            newRow[SPALTE_KOMMENTAR] = "";

            return newRow;

        }

    }

}
