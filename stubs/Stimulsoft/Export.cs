// Stand-in for a commercial report engine: export settings, and the Excel export (a SpreadsheetML 2003 .xls).
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using Stimulsoft.Report;

namespace Stimulsoft.Report.Export
{
    public enum StiPdfComplianceMode { None, PdfA3 }

    public abstract class StiExportSettings { }

    /// <summary>The compliance mode is kept but not honoured: the stand-in writes a plain PDF 1.4.</summary>
    public class StiPdfExportSettings : StiExportSettings
    {
        public StiPdfComplianceMode PdfComplianceMode { get; set; }
    }

    /// <summary>The stand-in's sheet has no pages, so page header and footer always appear once.</summary>
    public class StiExcelExportSettings : StiExportSettings
    {
        public bool UseOnePageHeaderAndFooter { get; set; }
    }

    /// <summary>Writes the rendered rows as one worksheet of an XML spreadsheet (Excel 2003 XML), one cell per text.</summary>
    internal static class ExcelWriter
    {
        private const string Ns = "urn:schemas-microsoft-com:office:spreadsheet";

        public static void Write(RenderedDocument doc, Stream stream)
        {
            var settings = new XmlWriterSettings { Encoding = new UTF8Encoding(false), Indent = true };
            using (var w = XmlWriter.Create(stream, settings))
            {
                w.WriteStartDocument();
                w.WriteProcessingInstruction("mso-application", "progid=\"Excel.Sheet\"");
                w.WriteStartElement("", "Workbook", Ns);
                w.WriteAttributeString("xmlns", "ss", null, Ns);
                w.WriteStartElement("", "Worksheet", Ns);
                w.WriteAttributeString("ss", "Name", Ns, "Bericht");
                w.WriteStartElement("", "Table", Ns);
                foreach (RenderedRow row in doc.Header.Concat(doc.Body).Concat(doc.Footer).Where(r => !r.Line))
                {
                    w.WriteStartElement("", "Row", Ns);
                    foreach (string cell in row.Cells)
                    {
                        w.WriteStartElement("", "Cell", Ns);
                        w.WriteStartElement("", "Data", Ns);
                        w.WriteAttributeString("ss", "Type", Ns, "String");
                        w.WriteString(cell ?? "");
                        w.WriteEndElement();
                        w.WriteEndElement();
                    }
                    w.WriteEndElement();
                }
                w.WriteEndDocument();
            }
        }
    }
}
