// Stand-in for a commercial report engine: the report, which loads a template, takes data, renders and exports.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Stimulsoft.Report.Components;
using Stimulsoft.Report.Components.Table;
using Stimulsoft.Report.Export;

namespace Stimulsoft.Report
{
    public enum StiExportFormat { Pdf, Excel }

    /// <summary>The data known to a report: what RegData registered, and the tables found in it.</summary>
    public class StiDictionary
    {
        /// <summary>Registered data by the name given to RegData.</summary>
        public Dictionary<string, object> Databases { get; } = new Dictionary<string, object>();

        internal Dictionary<string, DataTable> Tables { get; } = new Dictionary<string, DataTable>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Rebuilds the table list from the registered data: each DataTable of a DataSet under its own
        /// name (and "RegName.TableName"), a DataTable under the registered name, a list of objects or a single
        /// object as a table of its public properties.</summary>
        public void Synchronize()
        {
            Tables.Clear();
            foreach (var entry in Databases)
            {
                if (entry.Value is DataSet ds)
                {
                    foreach (DataTable t in ds.Tables)
                    {
                        Tables[t.TableName] = t;
                        Tables[entry.Key + "." + t.TableName] = t;
                    }
                }
                else if (entry.Value is DataTable dt)
                {
                    Tables[entry.Key] = dt;
                    if (!string.IsNullOrEmpty(dt.TableName) && !Tables.ContainsKey(dt.TableName)) Tables[dt.TableName] = dt;
                }
                else if (entry.Value is IEnumerable list && !(entry.Value is string))
                    Tables[entry.Key] = ToTable(entry.Key, list.Cast<object>());
                else if (entry.Value != null)
                    Tables[entry.Key] = ToTable(entry.Key, new[] { entry.Value });
            }
        }

        private static DataTable ToTable(string name, IEnumerable<object> items)
        {
            var table = new DataTable(name);
            foreach (object item in items.Where(i => i != null))
            {
                var props = item.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance)
                    .Where(p => p.CanRead && p.GetIndexParameters().Length == 0).ToList();
                foreach (var p in props)
                    if (!table.Columns.Contains(p.Name)) table.Columns.Add(p.Name, typeof(object));
                DataRow row = table.NewRow();
                foreach (var p in props) row[p.Name] = p.GetValue(item, null) ?? DBNull.Value;
                table.Rows.Add(row);
            }
            return table;
        }
    }

    public class StiReport
    {
        private XElement _template;
        private string _templatePath;
        internal RenderedDocument Document { get; private set; }

        public StiReport() { Pages.Add(new StiPage { Name = "Page1" }); }

        public List<StiPage> Pages { get; } = new List<StiPage>();

        public StiDictionary Dictionary { get; } = new StiDictionary();

        /// <summary>Reads a template file (the XML format in README.md).</summary>
        public void Load(string path)
        {
            _template = XDocument.Load(path).Root;
            _templatePath = path;
            Document = null;
        }

        public void RegData(string name, object data)
        {
            Dictionary.Databases[name] = data;
            Document = null;
        }

        /// <summary>Nothing is compiled here: templates are read as data. Resolves the registered data.</summary>
        public void Compile() { Dictionary.Synchronize(); }

        /// <summary>Lays out the template's title, texts and data tables, then the components added in code.</summary>
        public void Render()
        {
            Dictionary.Synchronize();
            var doc = new RenderedDocument { Landscape = Pages.Count > 0 && Pages[0].Orientation == StiPageOrientation.Landscape };
            if (_template != null) RenderTemplate(doc);
            foreach (StiPage page in Pages)
                foreach (StiComponent c in page.Components)
                    RenderComponent(c, doc);
            Document = doc;
        }

        public void ExportDocument(StiExportFormat format, string fileName, StiExportSettings settings = null)
        {
            if (Document == null) Render();
            using (var stream = File.Create(fileName))
            {
                if (format == StiExportFormat.Pdf) PdfWriter.Write(Document, stream);
                else ExcelWriter.Write(Document, stream);
            }
        }

        /// <summary>No viewer here: writes the report as a PDF to the temp folder and opens it with the system's viewer.</summary>
        public void Show()
        {
            string path = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(_templatePath ?? "Bericht") + "_Vorschau.pdf");
            ExportDocument(StiExportFormat.Pdf, path);
            Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
        }

        /// <summary>No designer here: opens the template file (plain XML) with the system's editor, or shows the report.</summary>
        public void Design()
        {
            if (_templatePath == null) { Show(); return; }
            Process.Start(new ProcessStartInfo(_templatePath) { UseShellExecute = true });
        }

        private void RenderTemplate(RenderedDocument doc)
        {
            string title = (string)_template.Attribute("Title");
            if (!string.IsNullOrEmpty(title)) doc.Body.Add(new RenderedRow(Resolve(title)) { Bold = true });
            bool anyData = false;
            foreach (XElement e in _template.Elements())
            {
                if (e.Name.LocalName == "Text") doc.Body.Add(new RenderedRow(Resolve(e.Value.Trim())));
                else if (e.Name.LocalName == "Data")
                {
                    anyData = true;
                    Dictionary.Tables.TryGetValue((string)e.Attribute("Source") ?? "", out DataTable t);
                    string cols = (string)e.Attribute("Columns");
                    RenderTable(doc, t, string.IsNullOrWhiteSpace(cols) ? null : cols.Split(',').Select(c => c.Trim()), (string)e.Attribute("Title"));
                }
            }
            if (!anyData)
                foreach (DataTable t in Dictionary.Tables.Values.Distinct())
                    RenderTable(doc, t, null, t.TableName);
        }

        private void RenderTable(RenderedDocument doc, DataTable t, IEnumerable<string> columns, string title)
        {
            if (!string.IsNullOrEmpty(title)) doc.Body.Add(new RenderedRow(title) { Bold = true, SpaceBefore = true });
            if (t == null) return;
            var cols = (columns ?? t.Columns.Cast<DataColumn>().Select(c => c.ColumnName)).Where(t.Columns.Contains).ToArray();
            int id = ++doc.TableCount;
            doc.Body.Add(new RenderedRow(cols) { Table = id, Bold = true });
            foreach (DataRow r in t.Rows)
                doc.Body.Add(new RenderedRow(cols.Select(c => Format(r[c])).ToArray()) { Table = id });
        }

        private void RenderComponent(StiComponent c, RenderedDocument doc)
        {
            if (c is StiPageHeaderBand) RenderBand((StiContainer)c, doc.Header);
            else if (c is StiPageFooterBand) RenderBand((StiContainer)c, doc.Footer);
            else if (c is StiTable table)
            {
                int id = ++doc.TableCount;
                var cells = table.Components.OfType<StiText>().ToList();
                int n = Math.Max(1, table.ColumnCount);
                for (int i = 0; i < cells.Count; i += n)
                {
                    var row = cells.Skip(i).Take(n).ToList();
                    doc.Body.Add(new RenderedRow(row.Select(x => Resolve(x.Text.ToString())).ToArray())
                    {
                        Table = id,
                        Bold = i / n < table.HeaderRowsCount || i / n >= table.RowCount - table.FooterRowsCount,
                        Align = row.Select(x => x.HorAlignment).ToArray()
                    });
                }
            }
            else if (c is StiContainer band) RenderBand(band, doc.Body);
            else RenderBand(new[] { c }, doc.Body);
        }

        private void RenderBand(StiContainer band, List<RenderedRow> rows) { RenderBand(band.Components, rows); }

        /// <summary>Components at the same Top make one row, placed by their Left and Width.</summary>
        private void RenderBand(IEnumerable<StiComponent> components, List<RenderedRow> rows)
        {
            foreach (var line in components.GroupBy(c => Math.Round(c.Top, 2)).OrderBy(g => g.Key))
            {
                if (line.Any(c => c is StiHorizontalLinePrimitive)) rows.Add(new RenderedRow() { Line = true });
                var texts = line.OfType<StiText>().OrderBy(t => t.Left).ToList();
                if (texts.Count == 0) continue;
                rows.Add(new RenderedRow(texts.Select(t => Resolve(t.Text.ToString())).ToArray())
                {
                    X = texts.Select(t => t.Left).ToArray(),
                    W = texts.Select(t => t.Width).ToArray(),
                    Align = texts.Select(t => t.HorAlignment).ToArray(),
                    Bold = texts.Any(t => t.Font != null && t.Font.Bold)
                });
            }
        }

        /// <summary>Replaces {Source.Column} by that column's value in the source's first row (empty when the
        /// source has no such column or no row); a placeholder naming no registered source stays as it is.</summary>
        private string Resolve(string text)
        {
            return Regex.Replace(text ?? "", @"\{([^{}]+)\.([^{}.]+)\}", m =>
                !Dictionary.Tables.TryGetValue(m.Groups[1].Value, out DataTable t) ? m.Value
                : t.Columns.Contains(m.Groups[2].Value) && t.Rows.Count > 0 ? Format(t.Rows[0][m.Groups[2].Value]) : "");
        }

        internal static string Format(object v)
        {
            switch (v)
            {
                case null: return "";
                case DBNull _: return "";
                case bool b: return b ? "x" : "";
                case DateTime d: return d.TimeOfDay == TimeSpan.Zero ? d.ToShortDateString() : d.ToString("g");
                case DateTimeOffset o: return o.LocalDateTime.ToString("g");
                case TimeSpan s: return (s < TimeSpan.Zero ? "-" : "") + ((long)Math.Abs(s.TotalHours)).ToString(CultureInfo.InvariantCulture) + ":" + Math.Abs(s.Minutes).ToString("00");
                case double x: return x.ToString("0.##");
                case float f: return f.ToString("0.##");
                case decimal m: return m.ToString("0.##");
                default: return v.ToString();
            }
        }
    }

    /// <summary>A rendered report: rows for the top and bottom of every page, and the body in between.</summary>
    internal class RenderedDocument
    {
        public bool Landscape;
        public int TableCount;
        public List<RenderedRow> Header = new List<RenderedRow>(), Body = new List<RenderedRow>(), Footer = new List<RenderedRow>();
    }

    /// <summary>One printed row: a text line, a row of a table (Table &gt; 0: columns sized together), placed texts
    /// (X and W in cm from the left margin) or a horizontal rule.</summary>
    internal class RenderedRow
    {
        public RenderedRow(params string[] cells) { Cells = cells; }
        public string[] Cells;
        public double[] X, W;
        public StiTextHorAlignment[] Align;
        public int Table;
        public bool Bold, Line, SpaceBefore;
    }
}
