/*
 * Builds report PDFs in the temp folder and returns each file path together with the rendered
 * StiReport. GetBericht picks the builder by report type. The monthly presence/absence report is
 * laid out entirely in code. GetAnwesenheitAbwesenheitData first produces a flat list of
 * month-marker, employee and month-total rows, and a loop then walks that list cell by cell into a
 * StiTable. The weekly report loads a template instead and fills a DataSet. Its day rows come from
 * getWochenberichtTageEinzeln via NeueZeile, and a single meta row carries the header values. Both
 * paths compile, render and export as PDF/A-3, and MayViewEntriesOfUser decides per employee
 * whether values are shown or blanked.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Stimulsoft.Report;
using Stimulsoft.Report.Export;
using Evrolor.Common;
using Evrolor.Common.Core.Zeiterfassung;
using Evrolor.Common.Core.Zeiterfassung.Berichte;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using System.Drawing;
using Stimulsoft.Report.Components;
using System.Drawing.Printing;
using Stimulsoft.Base.Drawing;
using System.Collections.ObjectModel;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Database;
using Stimulsoft.Report.Components.Table;
using EvroLor.AbsenceManagement;
using Evrolor.Common.Core;
using EvroLor.UserManagement;
using User = EvroLor.UserManagement.User;
using OrganisationalUnit = EvroLor.UserManagement.OrganisationalUnit;

namespace Evrolor.Zeiterfassung.Logic.Service.Berichte
{
    /// <summary>
    /// All members are static and no fields are kept, so each call builds its report from scratch
    /// and no state is shared between calls.
    /// </summary>
    public class BerichtService : BerichtConst
    {
        /// <summary>
        /// Returns a map with "tempPath" (the exported PDF) and "report" (the rendered report). The
        /// layout uses fixed positions on a landscape A4 page. The header texts span 9.3 + 18.39 =
        /// 27.69 wide, which matches the 27.7-wide footer line.
        /// </summary>
        private static StringHashMap GetBerichtMonatlichAnwesenheitAbwesenheit(BerichtOptionenMonatlichAnwesenheitAbwesenheit bOpt, StringHashMap I18N) {
            double headerTableRowHeight = 1.2;
            double tableRowHeight = 0.5;

            // The list holds, month after month, one month-marker row, one row per employee and
            // one month-total row.
            ObservableCollection<BerichtAnwesenheitAbwesenheitData> dataList = GetAnwesenheitAbwesenheitData(bOpt);
            int columnCount = 0;
            // Index 0 is always a month marker without Names, so the headings come from the row
            // after it. With 5 selected elements the table gets 5 + 1 = 6 columns, the extra one
            // being the leading label column.
            if (dataList.Count > 0) {
                columnCount = dataList[1].Names.Length + 1;
            }

            // The page being configured is the first page that a new StiReport already contains.
            Bericht bericht = new Bericht();
            StiReport report = new StiReport();
            bericht.Report = report;
            StiPage mainPage = (StiPage)bericht.Report.Pages[0];
            mainPage.PaperSize = PaperKind.A4;
            mainPage.Orientation = StiPageOrientation.Landscape;

            StiPageHeaderBand mainPageHeaderBand = new StiPageHeaderBand();
            mainPageHeaderBand.Height = 0.8;
            mainPageHeaderBand.Name = "PageHeaderBand";

            StiReportTitleBand mainTitleBand = new StiReportTitleBand();
            mainTitleBand.Height = 0.8;
            mainTitleBand.Name = "TitleBand";

            StiPageFooterBand mainPageFooterBand = new StiPageFooterBand();
            mainPageFooterBand.Height = 0.75;
            mainPageFooterBand.Name = "PageFooterBand";

            // Title, page header and page footer bands are attached directly to the page. The data
            // table added later sits below them.
            mainPage.Components.Add(mainTitleBand);
            mainPage.Components.Add(mainPageHeaderBand);
            mainPage.Components.Add(mainPageFooterBand);

            // The left header text takes the first 9.3 of the width. The organisation-unit text
            // starts exactly at 9.3 and is right-aligned. Both draw a bottom border in the same
            // colour, so together they read as one underlined header line.
            StiText headerText = new StiText();
            headerText.Height = 0.8;
            headerText.Text = (string)I18N.Value(MonatsberichtConst.HEADER);
            headerText.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            headerText.Font = new Font("Arial", 12F);
            headerText.Border.Style = StiPenStyle.Solid;
            headerText.Border.Side = StiBorderSides.Bottom;
            headerText.Border.Color = Color.FromArgb(70, 130, 180);
            headerText.Width = 9.3;
            headerText.VertAlignment = StiVertAlignment.Center;
            mainPageHeaderBand.Components.Add(headerText);

            StiText headerOUnit = new StiText();
            headerOUnit.Left = 9.3;
            headerOUnit.Height = 0.8;
            // The name shown is that of the organisational unit fetched with ID 0 through the
            // business facade. It is looked up again on every report run.
            headerOUnit.Text = SingletonBusinessFacade.Instance.UM4Manager.GetOrganisationalUnitByIDLight(0).Name;
            headerOUnit.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            headerOUnit.Font = new Font("Arial", 12F);
            headerOUnit.Border.Style = StiPenStyle.Solid;
            headerOUnit.Border.Side = StiBorderSides.Bottom;
            headerOUnit.Border.Color = Color.FromArgb(70, 130, 180);
            headerOUnit.Width = 18.39;
            headerOUnit.HorAlignment = StiTextHorAlignment.Right;
            headerOUnit.VertAlignment = StiVertAlignment.Center;
            mainPageHeaderBand.Components.Add(headerOUnit);

            // The footer holds a centred text near the bottom edge, a right-aligned text in the
            // upper right, and a grey line across the full width at the top of the band.
            StiText footerText11 = new StiText();
            footerText11.Left = 0.09;
            footerText11.Height = 0.29;
            footerText11.Width = 27.5;
            footerText11.Top = 0.45;
            footerText11.HorAlignment = StiTextHorAlignment.Center;
            footerText11.VertAlignment = StiVertAlignment.Bottom;
            footerText11.TextBrush = new StiSolidBrush(Color.LightSteelBlue);
            footerText11.Text.Value = (string)I18N.Value(MonatsberichtConst.FOOTER);

            StiText footerText = new StiText();
            footerText.Left = 21.08;
            footerText.Height = 0.53;
            footerText.Width = 6.57;
            footerText.Top = 0.08;
            footerText.HorAlignment = StiTextHorAlignment.Right;
            footerText.VertAlignment = StiVertAlignment.Top;
            footerText.TextBrush = new StiSolidBrush(Color.Black);
            footerText.Text = (string)I18N.Value(MonatsberichtConst.FOOTER_BIS);

            StiHorizontalLinePrimitive footerLine = new StiHorizontalLinePrimitive();
            footerLine.Name = "HorizontalFooterLine";
            footerLine.Color = Color.Gray;
            footerLine.Left = 0;
            footerLine.Width = 27.7;
            footerLine.Size = 1;

            mainPageFooterBand.Components.Add(footerText11);
            mainPageFooterBand.Components.Add(footerText);
            mainPageFooterBand.Components.Add(footerLine);

            // The title band shows four label/value pairs: from, to, creator and print date. Each
            // value box starts where its label box ends or just after it, for example the "Von"
            // label at 0 with width 0.8 and its value at 0.8.
            StiText titleTextVon = new StiText();
            titleTextVon.Name = "VonTitle";
            titleTextVon.Left = 0;
            titleTextVon.Height = 0.34;
            titleTextVon.Text = (string)I18N.Value(MonatsberichtConst.TITLE_VON);
            titleTextVon.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextVon.Font = new Font("Arial", 8.25F, FontStyle.Bold);
            titleTextVon.Width = 0.8;
            titleTextVon.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextVon);

            StiText titleTextBis = new StiText();
            titleTextBis.Name = "BisTitle";
            titleTextBis.Left = 3.6;
            titleTextBis.Height = 0.34;
            titleTextBis.Text = (string)I18N.Value(MonatsberichtConst.TITLE_BIS);
            titleTextBis.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextBis.Font = new Font("Arial", 8.25F, FontStyle.Bold);
            titleTextBis.Width = 0.8;
            titleTextBis.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextBis);

            StiText titleTextErsteller = new StiText();
            titleTextErsteller.Name = "ErstellerTitle";
            titleTextErsteller.Left = 15.8;
            titleTextErsteller.Height = 0.34;
            titleTextErsteller.Text = (string)I18N.Value(MonatsberichtConst.TITLE_ERSTELLER);
            titleTextErsteller.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextErsteller.Font = new Font("Arial", 8.25F, FontStyle.Bold);
            titleTextErsteller.Width = 1.8;
            titleTextErsteller.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextErsteller);

            StiText titleTextDruckdatum = new StiText();
            titleTextDruckdatum.Name = "DruckdatumTitle";
            titleTextDruckdatum.Left = 22.8;
            titleTextDruckdatum.Height = 0.34;
            titleTextDruckdatum.Text = (string)I18N.Value(MonatsberichtConst.TITLE_DRUCKDATUM);
            titleTextDruckdatum.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextDruckdatum.Font = new Font("Arial", 8.25F, FontStyle.Bold);
            titleTextDruckdatum.Width = 1.8;
            titleTextDruckdatum.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextDruckdatum);

            StiText titleTextVonValue = new StiText();
            titleTextVonValue.Name = "VonValue";
            titleTextVonValue.Left = 0.8;
            titleTextVonValue.Height = 0.34;
            // The dates use the short date format of the current culture, and only the date part
            // of Von and Bis is shown.
            titleTextVonValue.Text.Value = bOpt.Von.ToShortDateString();
            titleTextVonValue.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextVonValue.Font = new Font("Arial", 8.25F);
            titleTextVonValue.Width = 2.4;
            titleTextVonValue.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextVonValue);

            StiText titleTextBisValue = new StiText();
            titleTextBisValue.Name = "BisValue";
            titleTextBisValue.Left = 4.4;
            titleTextBisValue.Height = 0.34;
            titleTextBisValue.Text.Value = bOpt.Bis.ToShortDateString();
            titleTextBisValue.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextBisValue.Font = new Font("Arial", 8.25F);
            titleTextBisValue.Width = 2.4;
            titleTextBisValue.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextBisValue);

            StiText titleTextErstellerValue = new StiText();
            titleTextErstellerValue.Name = "ErstellerValue";
            titleTextErstellerValue.Left = 17.6;
            titleTextErstellerValue.Height = 0.34;
            // The creator is the employee currently logged in, not the employee the report is
            // about.
            titleTextErstellerValue.Text.Value = MitarbeiterService.ErmittleAktuellEingeloggtenMitarbeiter().FullName;
            titleTextErstellerValue.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextErstellerValue.Font = new Font("Arial", 8.25F);
            titleTextErstellerValue.Width = 5.2;
            titleTextErstellerValue.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextErstellerValue);

            StiText titleTextDruckdatumValue = new StiText();
            titleTextDruckdatumValue.Name = "DruckdatumValue";
            titleTextDruckdatumValue.Left = 24.8;
            titleTextDruckdatumValue.Height = 0.34;
            // The print date is taken when the report is built, as a short date followed by the
            // long time in the current culture.
            titleTextDruckdatumValue.Text.Value = DateTime.Now.ToShortDateString()+" "+DateTime.Now.ToLongTimeString();
            titleTextDruckdatumValue.TextBrush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
            titleTextDruckdatumValue.Font = new Font("Arial", 8.25F);
            titleTextDruckdatumValue.Width = 2.8;
            titleTextDruckdatumValue.VertAlignment = StiVertAlignment.Top;
            mainTitleBand.Components.Add(titleTextDruckdatumValue);

            // The table has one header row plus one row per list entry. After CreateCell the loop
            // below addresses the cells only through the running index colPt into
            // mainTable.Components, moving across a row and then into the next. This relies on the
            // cells being ordered row by row.
            StiTable mainTable = new StiTable();          
            mainTable.Name = "DataTable";
            mainTable.ColumnCount = columnCount;
            mainTable.RowCount = dataList.Count + 1;
            mainTable.HeaderRowsCount = 1;
            mainTable.FooterRowsCount = 0;
            mainTable.Width = mainPage.Width;
            mainPage.Components.Add(mainTable);
            mainTable.CreateCell();

            // colPt is the single cursor over all cells. headerDone makes the header row get
            // written exactly once, during the first list entry and before that entry's own row.
            int colPt = 0;
            bool headerDone = false;

            foreach (BerichtAnwesenheitAbwesenheitData data in dataList) {

                if (!(headerDone)) {
                    // The first header cell carries the label-column heading. The following cells
                    // carry the element names, in the same order as the Names array.
                    StiTableCell headerTC = (StiTableCell)mainTable.Components[colPt];
                    headerTC.Brush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
                    headerTC.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(180, 180, 180), 1, StiPenStyle.Solid);
                    headerTC.TextBrush = new StiSolidBrush(Color.White);
                    headerTC.WordWrap = true;
                    headerTC.Text.Value = (string)I18N.Value(MonatsberichtConst.HEADER_TABLE_FIRST_CELL);

                    headerTC.HorAlignment = StiTextHorAlignment.Center;
                    headerTC.VertAlignment = StiVertAlignment.Center;
                    headerTC.Height = headerTableRowHeight;
                    colPt++;

                    // The heading count equals Names.Length of the row at index 1, which is the
                    // same number that was used to size columnCount.
                    for (int i = 0; i < dataList[1].Names.Length; i++) {
                        StiTableCell headerTableCell = (StiTableCell)mainTable.Components[colPt];
                        headerTableCell.Brush = new StiSolidBrush(Color.FromArgb(70, 130, 180));
                        headerTableCell.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(180, 180, 180), 1, StiPenStyle.Solid);
                        headerTableCell.TextBrush = new StiSolidBrush(Color.White);
                        headerTableCell.WordWrap = true;
                        headerTableCell.Text.Value = dataList[1].Names[i];

                        headerTableCell.HorAlignment = StiTextHorAlignment.Center;
                        headerTableCell.VertAlignment = StiVertAlignment.Center;
                        headerTableCell.Height = headerTableRowHeight;
                        colPt++;
                    }
                    
                    headerDone = true;
                }

                // Only the first cell of a row depends on its kind. A month marker shows the month
                // name and a four-digit year from Monat, an employee row shows the formatted name,
                // and a total row shows a fixed label text.
                if (data.IsMonat) {
                    StiTableCell monatTableCell = (StiTableCell)mainTable.Components[colPt];
                    string datum = data.Monat.ToString("MMMM yyyy");
                    monatTableCell.Text.Value = datum;
                    monatTableCell.Brush = new StiSolidBrush(Color.FromArgb(230, 230, 230));
                    monatTableCell.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(70, 130, 180), 1, StiPenStyle.Solid);
                    monatTableCell.VertAlignment = StiVertAlignment.Center;
                    monatTableCell.HorAlignment = StiTextHorAlignment.Center;
                    monatTableCell.Height = tableRowHeight;
                } else if (data.IsMitarbeiter) {
                    StiTableCell mtaTableCell = (StiTableCell)mainTable.Components[colPt];
                    mtaTableCell.Text.Value = data.Mitarbeiter;
                    mtaTableCell.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(70, 130, 180), 1, StiPenStyle.Solid);
                    mtaTableCell.VertAlignment = StiVertAlignment.Center;
                    mtaTableCell.HorAlignment = StiTextHorAlignment.Left;
                    mtaTableCell.Height = tableRowHeight;
                } else if (data.IsMonatSumme) {
                    StiTableCell mSumTableCell = (StiTableCell)mainTable.Components[colPt];
                    mSumTableCell.Brush = new StiSolidBrush(Color.FromArgb(230, 230, 230));
                    mSumTableCell.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(70, 130, 180), 1, StiPenStyle.Solid);
                    mSumTableCell.TextBrush = new StiSolidBrush(Color.Black);
                    mSumTableCell.VertAlignment = StiVertAlignment.Center;
                    mSumTableCell.HorAlignment = StiTextHorAlignment.Right;
                    mSumTableCell.Text.Value = (string)I18N.Value(MonatsberichtConst.FOOTER_SUMMENZEILE);
                    mSumTableCell.Height = tableRowHeight;

                }

                // This moves the cursor past the label column, so the loop below starts at the
                // first value column of the same row.
                colPt++;

                // Each pass handles one value column. A month marker instead fills every remaining
                // cell in its inner loop and then breaks, so colPt is not advanced a second time
                // at the end of the pass. For example, with 3 elements the month row's cells 5, 6
                // and 7 are styled and colPt ends at 8.
                for (int i = 0; i < dataList[1].Names.Length; i++) {

                    if (data.IsMonat) {
                       
                        for (int y = 0; y < dataList[1].Names.Length; y++) {
                            StiTableCell monatTableCell = (StiTableCell)mainTable.Components[colPt];
                            monatTableCell.Brush = new StiSolidBrush(Color.FromArgb(230, 230, 230));
                            monatTableCell.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(70, 130, 180), 1, StiPenStyle.Solid);
                            monatTableCell.HorAlignment = StiTextHorAlignment.Center;
                            monatTableCell.Height = tableRowHeight;
                            colPt++;
                        }
                        break;
                    } else if (data.IsMitarbeiter) {
                        StiTableCell mainTableCell = (StiTableCell)mainTable.Components[colPt];
                        
                        // A null value becomes an empty cell, so positions that an employee row
                        // left unfilled show as blank.
                        string value = FormatValue(data.Types[i], data.Values[i]);                        
                        mainTableCell.Text.Value = value;

                        mainTableCell.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(70, 130, 180), 1, StiPenStyle.Solid);
                        mainTableCell.VertAlignment = StiVertAlignment.Center;
                        // Columns typed exactly "System.Decimal" are centred and all other columns
                        // are left-aligned. The null check comes first because IsNummer calls
                        // Equals on the type.
                        if (data.Types[i] != null && IsNummer(data.Types[i])) {
                            mainTableCell.HorAlignment = StiTextHorAlignment.Center;
                        } else {
                            mainTableCell.HorAlignment = StiTextHorAlignment.Left;
                        }
                        mainTableCell.Height = tableRowHeight;
                    } else if (data.IsMonatSumme) {
                        StiTableCell mSumTableCell = (StiTableCell)mainTable.Components[colPt];
                        mSumTableCell.Brush = new StiSolidBrush(Color.FromArgb(230, 230, 230));
                        mSumTableCell.Border = new StiBorder(StiBorderSides.All, Color.FromArgb(70, 130, 180), 1, StiPenStyle.Solid);
                        mSumTableCell.TextBrush = new StiSolidBrush(Color.Black);
                        mSumTableCell.VertAlignment = StiVertAlignment.Center;
                        mSumTableCell.HorAlignment = StiTextHorAlignment.Center;
                        mSumTableCell.Height = tableRowHeight;
                        // A total cell gets text only in decimal columns. Columns such as names or
                        // custom attributes stay empty in the total row, although they are still
                        // shaded.
                        if (data.Types[i] != null && IsNummer(data.Types[i])) {
                            mSumTableCell.Text.Value = data.Values[i].ToString();
                        }
                    }

                    colPt++;                   
                }
            }                        

            // The fixed file name in the temp folder goes through FileUtil.GetUnusedPath before
            // export. The returned path is the one actually written.
            string tempPath = Path.Combine(Path.GetTempPath(), "TmpMonatlichAbwAnw.pdf");
            
            // Compile and Render must run before ExportDocument, because the export writes the
            // rendered pages. The dictionary is synchronized after the export.
            bericht.Report.Compile();
            bericht.Report.Render();
            var pdfSettings = new StiPdfExportSettings();
            pdfSettings.PdfComplianceMode = StiPdfComplianceMode.PdfA3;
            tempPath = FileUtil.GetUnusedPath(tempPath);
            bericht.Report.ExportDocument(StiExportFormat.Pdf, tempPath, pdfSettings);
            bericht.Report.Dictionary.Synchronize();

            // Callers read the result under the keys "tempPath" and "report". Both report builders
            // use the same keys.
            StringHashMap resultMapRet = new StringHashMap();
            resultMapRet.Add("tempPath", tempPath);
            resultMapRet.Add("report", bericht.Report);

            return resultMapRet; 
        }

        /// <summary>
        /// Copies d's values by position into columns named after firstData.Names, so the table
        /// must already have a column for each of those names. If d has fewer values than there are
        /// names, the remaining columns keep their default.
        /// </summary>
        private static DataRow NeueZeileAnwAbw(DataTable tableDaten, BerichtAnwesenheitAbwesenheitData d, BerichtAnwesenheitAbwesenheitData firstData) {
            DataRow rowData = tableDaten.NewRow();

            int i = 0;
            foreach (string name in firstData.Names) {
                if (d.Values.Length > i) {                   
                    rowData[name] = d.Values[i];                    
                }
                i++;
            }
            return rowData;
        }

        /// <summary>
        /// Builds one block per calendar month from the month of Von through the month of Bis, each
        /// month always taken whole. For example, Von in mid-January and Bis early in March produce
        /// January, February and March. Each block is a marker row, then one row per employee in
        /// bOpt.Mitarbeiter, then a total row.
        /// </summary>
        private static ObservableCollection<BerichtAnwesenheitAbwesenheitData> GetAnwesenheitAbwesenheitData(BerichtOptionenMonatlichAnwesenheitAbwesenheit bOpt) {
            ObservableCollection<BerichtAnwesenheitAbwesenheitData> dataList = new ObservableCollection<BerichtAnwesenheitAbwesenheitData>();

            // The range is widened to whole months: it starts at midnight on the 1st of Von's
            // month and ends at the last millisecond of Bis's month.
            DateTime currentMonat = new DateTime(bOpt.Von.Year, bOpt.Von.Month, 1, 0, 0, 0, 0);
            DateTime dtEndMonth = new DateTime(bOpt.Bis.Year, bOpt.Bis.Month, DateTime.DaysInMonth(bOpt.Bis.Year, bOpt.Bis.Month), 23, 59, 59, 999);
            DateTime dtBeginn = currentMonat;  //Start des ersten Monats
            DateTime dtEnde = new DateTime(dtBeginn.Year, dtBeginn.Month, DateTime.DaysInMonth(dtBeginn.Year, dtBeginn.Month), 23, 59, 59, 999); //Ende des ersten Monats

            // Keyed by user ID. Each month overwrites the entry with that month's remaining leave,
            // or with zero when the figure is not visible or not available.
            Dictionary<ulong, decimal> resturlaubVomVormonatDic = new Dictionary<ulong, decimal>();

            // The loop runs while the current month's end is not later than the end of Bis's
            // month, so the month containing Bis is the last one processed.
            while (dtEnde.Ticks <= dtEndMonth.Ticks) {
                BerichtAnwesenheitAbwesenheitData bAA = new BerichtAnwesenheitAbwesenheitData();
                bAA.IsMonat = true;
                bAA.Monat = dtBeginn;
                dataList.Add(bAA);

                // Per month, every non-standard element gets a running total that starts at 0. A
                // second non-standard element with the same name is logged and stops the whole
                // report with an ApplicationException, because totals and columns are matched by
                // name.
                Dictionary<string, decimal> dataSummenDic = new Dictionary<string, decimal>();
                foreach (EvrolorAnAbwesenheitPresentationElement element in bOpt.AnAbwesenheiten) {

                    if (!(element.IsStandardAttribute)) {
                        if (!(dataSummenDic.Keys.Contains(element.Name))) {
                            dataSummenDic.Add(element.Name, 0);
                        } else {
                            AppLogManager.Info("Ab-/Anwesenheit mit doppeltem Namen [" + element.Name + "] gefunden.", LogAppModul.ZA_UM4);
                            throw new ApplicationException("Ab-/Anwesenheit mit doppeltem Namen [" + element.Name + "] gefunden.");
                        }
                    }
                }

                // Entry types and attributes are fetched again for every month. attributeList
                // holds the custom attributes first and then the standard ones.
                var entryTypeList = SingletoneUM4.Instance.am.GetCalendarEntryTypes();
                UserAttributeList attributeList = new UserAttributeList();
                var customAttributeList = SingletoneUM4.Instance.am.GetAttributeList(true);
                attributeList.AddRange(customAttributeList);
                var standardAttributeList = SingletoneUM4.Instance.am.GetAttributeList(false);
                attributeList.AddRange(standardAttributeList);

                foreach (Mitarbeiter user in bOpt.Mitarbeiter) {

                    // A minimal User with only the ID and org unit is built, just for the
                    // permission check. Its result controls whether this employee's values are
                    // shown, zeroed or blanked.
                    User u = new User();
                    u.ID = user.ID;
                    OrganisationalUnit orgUnit = new OrganisationalUnit();
                    orgUnit.ID = user.OrgUnit.ID;
                    orgUnit.Name = user.OrgUnit.Name;
                    u.OrgUnit = orgUnit;
                    bool mayViewEntries = SingletoneUM4.Instance.am.MayViewEntriesOfUser(u);

                    // Entries and overtime entries are requested for the current month window
                    // only. The vacation statistics are for the year of the month's end, as of
                    // that month's end.
                    AbsenceUser entryUser = SingletoneUM4.Instance.am.GetUserWithFullCalculationDetailsEx(user.ID, dtBeginn, dtEnde, true);
                    CalendarEntryList overTimeEntriesOfUser = SingletoneUM4.Instance.am.GetOvertimeEntriesOfUser(entryUser, dtBeginn, dtEnde, true, true, true);
                    VacationYearStatistics vacationYearStatistics = SingletoneUM4.Instance.am.GetVacationYearStatisticsForUserWithID(user.ID, dtEnde.Year, dtEnde, false, new DateTime(0), new DateTime(0));
                                        

                    BerichtAnwesenheitAbwesenheitData bAAData = new BerichtAnwesenheitAbwesenheitData();
                    bAAData.Mitarbeiter = u.GetFormattedName(true);
                    bAAData.IsMitarbeiter = true;                 

                    // Both branches store the same value. The one taken only depends on whether
                    // the user ID is already a key.
                    if (resturlaubVomVormonatDic.Keys.Contains(user.ID)) {
                        if (mayViewEntries && vacationYearStatistics != null) {
                            resturlaubVomVormonatDic[user.ID] = vacationYearStatistics.LeaveRemainingOnDueDate;
                        } else {
                            resturlaubVomVormonatDic[user.ID] = decimal.Zero;
                        }
                    } else {
                        if (mayViewEntries && vacationYearStatistics != null) {
                            resturlaubVomVormonatDic.Add(user.ID, vacationYearStatistics.LeaveRemainingOnDueDate);
                        } else {
                            resturlaubVomVormonatDic.Add(user.ID, decimal.Zero);
                        }
                    }

                    // Each slot of the arrays matches one selected element. x advances for every
                    // element, so slots of unmatched elements stay null at their own position.
                    int size = bOpt.AnAbwesenheiten.Count;
                    bAAData.Names = new string[size];
                    bAAData.Types = new string[size];
                    bAAData.Values = new object[size];

                    int x = 0;
                    foreach (EvrolorAnAbwesenheitPresentationElement element in bOpt.AnAbwesenheiten) {
                        // Standard elements are filled by fixed names. A standard element with any
                        // other name gets its Name and Type set but keeps a null value, which
                        // later shows as an empty cell.
                        if (element.IsStandardAttribute) {
                            bAAData.Names[x] = element.Name;
                            bAAData.Types[x] = ((EvrolorAnAbwesenheitPresentationElement)element.That).Type;
                            if (element.Name.Equals("Mitarbeitername")) {
                                if (mayViewEntries) {
                                    bAAData.Values[x] = user.FullName;
                                } else {
                                    // Without permission the name is kept and the language text is
                                    // appended to it. If that text is missing, the
                                    // null-conditional call yields null and only the name remains.
                                    bAAData.Values[x] = user.FullName + bOpt.Lang.Value(BerichtLang.HESITANTSECURITYREASONS)?.ToString();
                                }
                            } else if (element.Name.Equals("Personalnummer")) {

                                bAAData.Values[x] = user.PersonnelNumber;
                            } else if (element.Name.Equals("Abteilung")) {
                                bAAData.Values[x] = user.OrgUnit.Name;
                            } else if (element.Name.Equals("Urlaubsabzuege")) {
                                // Without permission or without statistics an int 0 is stored,
                                // while the visible case stores the statistics value. Either way
                                // the cell text comes from ToString.
                                if (mayViewEntries && vacationYearStatistics != null) {
                                    bAAData.Values[x] = vacationYearStatistics.LeaveSubtractionsApproved;
                                } else {
                                    bAAData.Values[x] = 0;
                                }
                            } else if (element.Name.Equals("Resturlaubsanspruch")) {
                                if (mayViewEntries && vacationYearStatistics != null) {
                                    bAAData.Values[x] = vacationYearStatistics.LeaveRemainingOnDueDate;
                                } else {
                                    bAAData.Values[x] = 0;
                                }
                            }
                            x++;
                            
                        } else {
                            // The heading is the element's name, also where this row leaves the
                            // slot unfilled.
                            bAAData.Names[x] = element.Name;
                            // Every calendar entry type whose AbsName equals the element name
                            // adds to the element's slot and to the same month total. Two types
                            // sharing one name therefore share one slot.
                            if (element.IsAnwAbwType) {
                                decimal addDec = decimal.Zero;
                                foreach (CalendarEntryType entryType in entryTypeList.ToList()) {
                                    if (entryType.AbsName.Equals(element.Name)) {                                       
                                        // The count covers only entries inside this month's
                                        // window, because both lists were requested for dtBeginn
                                        // to dtEnde.
                                        decimal absenceCount = GetAbsenceCountByUser(entryUser.ActualCalendarEntries, overTimeEntriesOfUser, entryType.ID);

                                        decimal actCount = decimal.Zero;
                                        if (dataSummenDic.TryGetValue(element.Name, out actCount)) {
                                            addDec = actCount;
                                            bAAData.Names[x] = entryType.AbsName;
                                            bAAData.Types[x] = "System.Decimal";

                                            if (mayViewEntries) {
                                                // The slot starts from 0 on the first matching type
                                                // and accumulates further matching types. The cast
                                                // assumes the slot holds a decimal, which is the
                                                // only type this branch writes.
                                                bAAData.Values[x] = (bAAData.Values[x] == null ? decimal.Zero : (decimal)bAAData.Values[x]) + absenceCount;
                                                addDec += absenceCount;
                                            } else {
                                                bAAData.Values[x] = decimal.Zero;
                                            }

                                        }
                                        dataSummenDic[element.Name] = addDec;
                                    }
                                }
                            } else if (element.IsCustomAttribute) {
                                // The loop takes the first visible attribute that has the
                                // element's name and that the user also has as a visible
                                // attribute. The user's stored value is replaced by the translated
                                // text of the matching predefined value where one is set.
                                foreach (UserAttribute attribute in attributeList) {
                                    if (attribute.Visible) {
                                        bool attrOfUserFound = false;
                                        foreach (UserAttribute userAttribute in entryUser.Attributes) {
                                            if (userAttribute.Visible && userAttribute.Name.Equals(attribute.Name) && element.Name.Equals(attribute.Name)) {
                                                bAAData.Names[x] = attribute.Name;
                                                bAAData.Types[x] = attribute.DataType;

                                                string value = userAttribute.Value;
                                                if (value != null) {
                                                    UserAttributePredefinedValue prVal = userAttribute.PossibleValues.FirstOrDefault(p => p.Value.Equals(value));
                                                    if (prVal.TranslatedValue != null) {
                                                        value = prVal.TranslatedValue;
                                                    }
                                                }

                                                // Without permission the cell is an empty string, so
                                                // the column still appears but shows nothing for
                                                // this employee.
                                                if (mayViewEntries) {
                                                    bAAData.Values[x] = value;
                                                } else {
                                                    bAAData.Values[x] = "";
                                                }

                                                attrOfUserFound = true;
                                                break;
                                            }
                                        }
                                        // Once the user's value is found, the outer attribute loop
                                        // stops too, so later attributes of the same name cannot
                                        // overwrite it.
                                        if (attrOfUserFound) {
                                            break;
                                        }
                                    }
                                }
                            }
                            x++;
                        }
                    }
                    
                    dataList.Add(bAAData);
                }
                
                // The total row fills only positions of presence/absence types, with the month
                // totals gathered above. All other positions stay null and show empty in the
                // table.
                BerichtAnwesenheitAbwesenheitData bAAMonatSumme = new BerichtAnwesenheitAbwesenheitData();
                bAAMonatSumme.IsMonatSumme = true;
                bAAMonatSumme.Monat = dtBeginn;
                bAAMonatSumme.Names = new string[bOpt.AnAbwesenheiten.Count];
                bAAMonatSumme.Values = new object[bOpt.AnAbwesenheiten.Count];
                bAAMonatSumme.Types = new string[bOpt.AnAbwesenheiten.Count];

                int y = 0;
                // y advances for every element, so a total lands at the element's position in the
                // selection, as x does for an employee row.
                foreach (EvrolorAnAbwesenheitPresentationElement element in bOpt.AnAbwesenheiten) {
                    if (element.IsAnwAbwType) {                       
                        bAAMonatSumme.Names[y] = element.Name;
                        bAAMonatSumme.Values[y] = dataSummenDic[element.Name];
                        bAAMonatSumme.Types[y] = "System.Decimal";
                    }
                    y++;
                }

                dataList.Add(bAAMonatSumme);
                // dtEnde is advanced by one month and then moved to that month's last day. From
                // the end of April, AddMonths gives the 30th of May, and GetEndOfMonth then lifts
                // it to the 31st.
                dtBeginn = dtBeginn.AddMonths(1);                
                dtEnde = DateTimeUtil.GetEndOfMonth(dtEnde.AddMonths(1));
            }
            return dataList;
        }

        /// <summary>
        /// Sums two kinds of amounts for one entry type. Normal entries with status APPROVAL or
        /// CANCELAPPLICATION add their length in work days, provided their class does not contain
        /// "OVERTIME". Approved overtime entries add their minutes as hours regardless of sign, so
        /// both 90 and -90 minutes add 1.5. The result is therefore in days or hours depending on
        /// the type.
        /// </summary>
        private static decimal GetAbsenceCountByUser(CalendarEntryList entries, CalendarEntryList overTimeEntries, int absenceID) {
            decimal count = 0;
            foreach (CalendarEntry entry in entries) {
                if(entry.ActualStatus == "APPROVAL" || entry.ActualStatus == "CANCELAPPLICATION") {
                    if (!(entry.Type.CalClass.Contains("OVERTIME")) && entry.Type.ID == absenceID) {
                        count += entry.TotalLengthInWorkDays;
                    }
                }
            }
            foreach (CalendarEntry entry in overTimeEntries) {
                if (entry.ActualStatus == "APPROVAL" && entry.Type.ID == absenceID) {
                    count += Math.Abs(entry.OverTimeMinutes) / (decimal)60.0;
                }
            }
            return count;
        }

        /// <summary>
        /// Erstellt einen Bericht anhand der Vertragsdaten des Mitarbeiters und die zu überprüfenden Daten aus der Datenbank
        /// </summary>
        /// <param name="bOpt"></param>
        /// <returns></returns>
        public static StringHashMap GetBericht(BasisBerichtOptionen bOpt, StringHashMap I18N) {
            // For a report type that neither branch handles, an empty map is returned without
            // "tempPath" or "report".
            StringHashMap resMap = new StringHashMap();
            if (bOpt.Typ == BerichtTyp.MONATLICH_ANWESENHEIT_ABWESENHEIT) {
                resMap = GetBerichtMonatlichAnwesenheitAbwesenheit((BerichtOptionenMonatlichAnwesenheitAbwesenheit)bOpt,  I18N);
            } else if (bOpt.Typ == BerichtTyp.WOECHENTLICH_KLEINSTARBEITNEHMER) {
                resMap =  GetBerichtWochentlichKleinstarbeitnehmer((BerichtOptionenWochentlichKleinstarbeitnehmer)bOpt, I18N);
            }
            return resMap;
        }

        /// <summary>
        /// Only the exact string "System.Decimal" counts as a number. The argument must not be
        /// null, so callers check for null first.
        /// </summary>
        private static bool IsNummer(string Type) {
            var isNummer = false;
            if (Type.Equals("System.Decimal")) {
                isNummer = true;
            }
            return isNummer;
        }

        /// <summary>
        /// Wandelt den übergebenen Wert in einen Text um; null ergibt einen leeren Text.
        /// </summary>
        /// <param name="type">Der Typ des Wertes</param>
        /// <param name="value">Der zu formatierende Wert</param>
        /// <returns></returns>
        private static string FormatValue(string type, object value) {

            // Non-null values are turned into text with ToString, so decimals follow the current
            // culture's number format.
            string retVal = "";
            if (value != null) {
                retVal = value.ToString();
            }
            return retVal;
        }

        /// <summary>
        /// Erstellt einen Bericht anhand der Vertragsdaten des Mitarbeiters und die zu überprüfenden Daten aus der Datenbank
        /// </summary>
        /// <param name="bOpt"></param>
        /// <returns></returns>
        private static StringHashMap GetBerichtWochentlichKleinstarbeitnehmer(BerichtOptionenWochentlichKleinstarbeitnehmer bOpt, StringHashMap i18N) {
            // The day data and the weekly totals come back in one map under MonatsberichtConst
            // keys. The casts below depend on the value types put there by
            // getWochenberichtTageEinzeln.
            StringHashMap resMap = getWochenberichtTageEinzeln(bOpt);
            List<AuswertungMonatsberichtTagDto> data = (List<AuswertungMonatsberichtTagDto>)resMap.Value(MonatsberichtConst.TAGE);

            //Prüfung, ob der aktuell eingeloggte MA berechtigt ist, die CalendarEntries des ausgewählten Mitarbeiters einzusehen            
            User u = new User();
            u.ID = bOpt.MaAusgewaehlt.ID;
            OrganisationalUnit orgUnit = new OrganisationalUnit();
            orgUnit.ID = bOpt.MaAusgewaehlt.OrgUnit.ID;
            orgUnit.Name = bOpt.MaAusgewaehlt.OrgUnit.Name;
            u.OrgUnit = orgUnit;
            bool mayViewEntries = SingletoneUM4.Instance.am.MayViewEntriesOfUser(u);
            Bericht bericht = new Bericht();
            // The layout comes from a template file. Its data sources must match the DataSet name
            // "ZEData" and the tables "I18N", "Data" and "Meta" built below.
            var locFile = MonatsberichtService.GetBerichtePfad("WochentlichKleinstarbeitnehmer.mrt");
            bericht.Report.Load(locFile);

            // This flag is always true here and is passed to every NeueZeile call, so absence
            // details are always produced in that mode.
            bool isIndustrieZeit = true;
            DataSet ds = new DataSet("ZEData");
            // Every translation key becomes one string column, and a single row carries all the
            // texts for the template.
            DataTable i18nTable = new DataTable("I18N");
            DataRow i18nRow = i18nTable.NewRow();
            foreach (string key in i18N.GetKeys()) {
                i18nTable.Columns.Add(key, typeof(string));
                i18nRow[key] = i18N.Value(key);
            }
            i18nTable.Rows.Add(i18nRow);
            ds.Tables.Add(i18nTable);
            // One row is written per time booking, repeating the day's values in each. For
            // example, a day with three bookings gives three rows. A day without bookings gives a
            // single row with empty booking columns and a zero duration.
            DataTable tableDaten = new DataTable("Data");
            tableDaten.Columns.Add("tag", typeof(DateTime));
            tableDaten.Columns.Add("tagessumme", typeof(TimeSpan));
            tableDaten.Columns.Add("tagessoll", typeof(TimeSpan));
            tableDaten.Columns.Add("tagesdiff", typeof(TimeSpan));
            tableDaten.Columns.Add("keineArbeitszeitGeplant", typeof(bool));
            tableDaten.Columns.Add("feiertag", typeof(bool));
            tableDaten.Columns.Add("anwesenheit", typeof(bool));
            tableDaten.Columns.Add("abwesenheit", typeof(bool));
            tableDaten.Columns.Add("abwesenheitDetail", typeof(string));
            tableDaten.Columns.Add("von", typeof(DateTimeOffset));
            tableDaten.Columns.Add("bis", typeof(DateTimeOffset));
            tableDaten.Columns.Add("dauer", typeof(TimeSpan));
            tableDaten.Columns.Add("zeittyp", typeof(int));
            tableDaten.Columns.Add("zeittypText", typeof(string));
            tableDaten.Columns.Add("korrektur", typeof(bool));
            tableDaten.Columns.Add("automPausenabzugDauer", typeof(TimeSpan));
            foreach (var tag in data) {
                if (tag.zeitbuchungen.Count > 0) {
                    int idx = -1;
                    foreach (Zeitbuchung zb in tag.zeitbuchungen) {
                        idx++;
                        DataRow rowData = NeueZeile(tableDaten, tag, mayViewEntries, isIndustrieZeit);
                        rowData["von"] = zb.von;
                        rowData["bis"] = zb.bis;
                        rowData["dauer"] = zb.dauer;
                        rowData["zeittyp"] = zb.zeittyp.Id;
                        rowData["zeittypText"] = zb.zeittyp.Bezeichnung;
                        rowData["korrektur"] = zb.korrekturbuchung;
                        tableDaten.Rows.Add(rowData);
                    }
                } else {
                    DataRow rowData = NeueZeile(tableDaten, tag, mayViewEntries, isIndustrieZeit);
                    tableDaten.Rows.Add(rowData);
                }
            }
            ds.Tables.Add(tableDaten);
            // The meta table always gets exactly one row with the employee, the week and the
            // weekly totals.
            DataTable tableSummen = new DataTable("Meta");
            tableSummen.Columns.Add("mitarbeiterId", typeof(int));
            tableSummen.Columns.Add("name", typeof(string));
            tableSummen.Columns.Add("personalnummer", typeof(string));
            tableSummen.Columns.Add("abteilung", typeof(string));
            tableSummen.Columns.Add("kw", typeof(int));
            tableSummen.Columns.Add("jahr", typeof(int));
            tableSummen.Columns.Add("istArbeitszeit", typeof(TimeSpan));
            tableSummen.Columns.Add("sollArbeitszeit", typeof(TimeSpan));
            tableSummen.Columns.Add("diffArbeitszeit", typeof(TimeSpan));
            tableSummen.Columns.Add("feiertage", typeof(double));
            tableSummen.Columns.Add("automPausenabzuege", typeof(double));
            tableSummen.Columns.Add("Firma", typeof(string));
            tableSummen.Columns.Add("Ersteller", typeof(string));
            tableSummen.Columns.Add("abgeschlossen", typeof(bool));
            tableSummen.Columns.Add("abgeschlossenAm", typeof(string));
            tableSummen.Columns.Add("ersterTag", typeof(DateTime));

            // A week can span two months. It is marked as closed only when the months of both its
            // first and its last day are closed.
            DateTime ersterTag = DateTimeUtil.GetFirstDayOfWeek(bOpt.TagInDerWoche);
            bool istErsterMonatAbgeschlossen = SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(bOpt.MaAusgewaehlt.ID, ersterTag);
            DateTime letzterTag = DateTimeUtil.GetLastDayOfWeek(bOpt.TagInDerWoche);
            bool istLetzterMonatAbgeschlossen = SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(bOpt.MaAusgewaehlt.ID, letzterTag);

            DataRow headerRow = tableSummen.NewRow();
            headerRow["abgeschlossen"] = istErsterMonatAbgeschlossen && istLetzterMonatAbgeschlossen;

            // The closing date is looked up for the last day of the week. Without one, an empty
            // string is stored.
            DateTime? abschlussDatumGes = SingletonBusinessFacade.Instance.GetAbschlussdatumUeberstundenStandardkonto((long)bOpt.MaAusgewaehlt.ID, letzterTag);
            headerRow["abgeschlossenAm"] = (abschlussDatumGes.HasValue ? abschlussDatumGes.Value.ToShortDateString() : "");


            headerRow["Firma"] = SingletoneUM4.Instance.am.GetOrganisationalUnitByIDLight(0).Name;
            headerRow["Ersteller"] = SingletoneUM4.Instance.am.LoggedUser.UserFullName;
            headerRow["mitarbeiterId"] = bOpt.MaAusgewaehlt.ID;
            headerRow["name"] = bOpt.MaAusgewaehlt.FullName;
            headerRow["ersterTag"] = ersterTag;
            headerRow["kw"] = DateTimeUtil.GetCalendarWeek(bOpt.TagInDerWoche);
            headerRow["personalnummer"] = bOpt.MaAusgewaehlt.PersonnelNumber;
            headerRow["abteilung"] = bOpt.MaAusgewaehlt.OrgUnitName;
            // The year is taken three days after the first day of the week. If the week starts on
            // Monday this is the Thursday, which by ISO 8601 decides which year a calendar week
            // belongs to.
            headerRow["jahr"] = ersterTag.AddDays(3).Year;
            // These casts fail if a key is missing or holds another type, so they must match what
            // getWochenberichtTageEinzeln adds.
            TimeSpan istArbeitszeit = (TimeSpan)resMap.Value(MonatsberichtConst.TAGESARBEITSZEIT);
            headerRow["istArbeitszeit"] = istArbeitszeit;
            TimeSpan sollArbeitszeit = (TimeSpan)resMap.Value(MonatsberichtConst.SOLLTAGESARBEITSZEIT);
            headerRow["sollArbeitszeit"] = sollArbeitszeit;
            TimeSpan diffArbeitszeit = (TimeSpan)resMap.Value(MonatsberichtConst.DIFFTAGESARBEITSZEIT);
            headerRow["diffArbeitszeit"] = diffArbeitszeit;
            headerRow["feiertage"] = (double)resMap.Value(MonatsberichtConst.ANZAHL_FEIERTAGE);
            headerRow["automPausenabzuege"] = (double)resMap.Value(MonatsberichtConst.ANZAHL_AUTOM_PAUSEN);
            tableSummen.Rows.Add(headerRow);
            ds.Tables.Add(tableSummen);
            // Registering the data must come before Compile and Render below, because the template
            // reads its data from these tables.
            bericht.Report.RegData("ZEData", ds);
            bericht.Report.Dictionary.Synchronize();


            // The same export sequence as in the monthly report is used, with a file name of its
            // own, so the two reports do not share a temp path.
            string tempPath = Path.Combine(Path.GetTempPath(), "WochentlichKleinstarbeitnehmer.pdf");

            bericht.Report.Compile();
            bericht.Report.Render();
            var pdfSettings = new StiPdfExportSettings();
            pdfSettings.PdfComplianceMode = StiPdfComplianceMode.PdfA3;
            tempPath = FileUtil.GetUnusedPath(tempPath);
            bericht.Report.ExportDocument(StiExportFormat.Pdf, tempPath, pdfSettings);
            bericht.Report.Dictionary.Synchronize();

            StringHashMap resultMapRet = new StringHashMap();
            resultMapRet.Add("tempPath", tempPath);
            resultMapRet.Add("report", bericht.Report);

            return resultMapRet;
        }


        /// <summary>
        /// Collects the seven days of the week that contains TagInDerWoche. The week's calendar
        /// entries are loaded once. MitarbeiterService.ErmittleTagesdaten is then called per day
        /// and adds to the running totals passed by ref. The map returns the day list plus
        /// holidays, target time, actual time, automatic pauses and the rounded difference.
        /// </summary>
        private static StringHashMap getWochenberichtTageEinzeln(BerichtOptionenWochentlichKleinstarbeitnehmer bOpt) {

            MitarbeiterEinstellungen mEinstellungen = MitarbeiterService.GetMitarbeiterEinstellungen(bOpt.MaAusgewaehlt.ID, false);

            StringHashMap resultMap = new StringHashMap();
            AbsenceUser user = SingletoneUM4.Instance.am.GetUser(bOpt.MaAusgewaehlt.ID, false, true, false, false, false, (int)EntryQueryMode.ALL_ENTRIES);
                        
            // The set-up time is given in whole minutes and turned into a TimeSpan, so 15 becomes
            // 00:15:00.
            int ruestzeit = MitarbeiterService.GetRuestzeitDesMitarbeiters(bOpt.MaAusgewaehlt.ID);
            TimeSpan ruestzeitTS = new TimeSpan(0, ruestzeit, 0);

            List<CalendarDate> holidayList = SingletoneUM4.Instance.am.GetHolidayListOfUser(user);

            List<AuswertungMonatsberichtTagDto> tageDto = new List<AuswertungMonatsberichtTagDto>();
            TimeSpan gesArbeitszeit = new TimeSpan();
            TimeSpan sollArbeitszeit = new TimeSpan();
            TimeSpan summeUeberstundenFrei = new TimeSpan();
            TimeSpan summeUeberstundenAusbezahlt = new TimeSpan();
            TimeSpan gesUeberstundenSaldo = new TimeSpan();
            double gesFeiertage = 0;
            double gesAutomPausenabzuege = 0;

            DateTime currentDate = DateTime.Now.AddDays(-1); //für zeiten die in der zukunft liegen, kommen fehler. daher tag davor
            // endECC is the last millisecond of yesterday and is handed to every day's calculation
            // as its cut-off.
            DateTime endECC = new DateTime(currentDate.Year, currentDate.Month, currentDate.Day, 23, 59, 59, 999);

            DateTime firstDateOfWeek = DateTimeUtil.GetFirstDayOfWeek(bOpt.TagInDerWoche);
            DateTime lastDateOfWeek = DateTimeUtil.GetLastDayOfWeek(bOpt.TagInDerWoche);

            DateTime startTag = firstDateOfWeek;
            //ECC entsprechend Von/Bis herausfiltern
            CalendarEntryList ceListAll = SingletoneUM4.Instance.am.GetCalendarEntriesOfUsers(
                                  new List<AbsenceUser>() { user }, firstDateOfWeek, lastDateOfWeek, true, true, true, false, false);
           
            // These values are passed by ref through all days, so whatever one day's calculation
            // stores in them carries over to the next day.
            ZuschlagWerte zuschlagWertRet = null;
            bool zuschlagWertFound = false;
            List<ZeiterfassungZeitstempel> zeitstempelList = null;

            while (startTag <= lastDateOfWeek) {
                DateTime startTagDateMin = new DateTime(startTag.Year, startTag.Month, startTag.Day, 0, 0, 0, 0);
                // Every day gets a fresh CalendarEntrysTagesDaten built over the same week list.
                var ceList = new CalendarEntrysTagesDaten(ceListAll);

                AuswertungMonatsberichtTagDto taggy = MitarbeiterService.ErmittleTagesdaten(bOpt.MaAusgewaehlt, user,
                                    startTagDateMin, ref zeitstempelList, ref summeUeberstundenFrei, ref summeUeberstundenAusbezahlt, ref gesFeiertage, ref gesAutomPausenabzuege,
                                     ref sollArbeitszeit, ref gesArbeitszeit, ref gesUeberstundenSaldo, ref zuschlagWertRet, zuschlagWertFound, ruestzeitTS, holidayList,
                                     mEinstellungen, endECC, ceList, false);
                tageDto.Add(taggy);
                startTag = startTag.AddDays(1);
            }

            resultMap.Add(MonatsberichtConst.TAGE, tageDto);
            resultMap.Add(MonatsberichtConst.ANZAHL_FEIERTAGE, gesFeiertage);
            resultMap.Add(MonatsberichtConst.SOLLTAGESARBEITSZEIT, sollArbeitszeit);
            resultMap.Add(MonatsberichtConst.TAGESARBEITSZEIT, gesArbeitszeit);
            resultMap.Add(MonatsberichtConst.ANZAHL_AUTOM_PAUSEN, gesAutomPausenabzuege);
            // The difference is actual minus target and is the only total rounded by
            // TimeSpanUtil.RoundMinutes. For example, 38:30 actual against 40:00 target gives
            // -1:30.
            TimeSpan diffArbeitszeit = gesArbeitszeit - sollArbeitszeit;
            resultMap.Add(MonatsberichtConst.DIFFTAGESARBEITSZEIT, TimeSpanUtil.RoundMinutes(diffArbeitszeit));

            return resultMap;
        }

        /// <summary>
        /// Fills only the per-day columns. The booking columns are left to the caller, and "dauer"
        /// starts at zero so that rows without bookings show zero.
        /// </summary>
        private static DataRow NeueZeile(DataTable tableDaten, AuswertungMonatsberichtTagDto tag, bool abwesenheitenSehen, bool isIndustrieZeit) {
            DataRow rowData = tableDaten.NewRow();

            rowData["tag"] = tag.tagesdatum;
            rowData["tagessumme"] = tag.Tagesarbeitszeit;
            rowData["tagessoll"] = tag.SollTagesarbeitszeit;
            rowData["tagesdiff"] = tag.DiffTagesarbeitszeit;
            rowData["keineArbeitszeitGeplant"] = tag.keineArbeitszeitGeplant;
            rowData["feiertag"] = tag.IsFeiertag;
            rowData["anwesenheit"] = tag.anwesenheit;
            rowData["abwesenheit"] = tag.abwesenheit;
            // Without permission the details stay empty. Otherwise they come from the day object
            // in the given time mode.
            rowData["abwesenheitDetail"] = abwesenheitenSehen ? tag.AbwesenheitsdetailsKummuliert(isIndustrieZeit) : "";
            rowData["dauer"] = new TimeSpan();
            // A missing automatic pause deduction is stored as a zero TimeSpan, so the column
            // never holds DBNull.
            if (tag.DauerAutomatischerPausenabzug.HasValue) {
                rowData["automPausenabzugDauer"] = tag.DauerAutomatischerPausenabzug;
            } else {
                rowData["automPausenabzugDauer"] = new TimeSpan();
            }
            return rowData;
        }

    }
}
