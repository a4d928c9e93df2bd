// Stand-in for a commercial report engine: a minimal PDF 1.4 writer (text in the standard Helvetica fonts, A4 pages).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Stimulsoft.Report.Components;

namespace Stimulsoft.Report
{
    internal static class PdfWriter
    {
        private const double Cm = 72 / 2.54, Margin = Cm, Size = 9, MinSize = 5;

        // Advance widths (1/1000 em) of Helvetica for the characters 32..126, from the font's public metrics.
        private static readonly short[] Widths =
        {
            278, 278, 355, 556, 556, 889, 667, 191, 333, 333, 389, 584, 278, 333, 278, 278,
            556, 556, 556, 556, 556, 556, 556, 556, 556, 556, 278, 278, 584, 584, 584, 556,
            1015, 667, 667, 722, 722, 667, 611, 778, 722, 278, 500, 667, 556, 833, 722, 778,
            667, 778, 722, 667, 611, 722, 667, 944, 667, 667, 611, 278, 278, 278, 469, 556,
            333, 556, 556, 500, 556, 556, 278, 556, 556, 222, 222, 500, 222, 833, 556, 556,
            556, 556, 333, 500, 278, 556, 500, 722, 500, 500, 500, 334, 260, 334, 584
        };

        private static double TextWidth(string s, double size, bool bold)
        {
            double w = (s ?? "").Sum(c => c >= 32 && c <= 126 ? Widths[c - 32] : 556);
            return w * size / 1000 * (bold ? 1.08 : 1);
        }

        private class TableLayout { public double Size; public double[] X, W; }

        public static void Write(RenderedDocument doc, Stream stream)
        {
            // Pages here are always A4, portrait or landscape, with a fixed 1 cm margin;
            // Stimulsoft takes the page size and margins from each page's own settings.
            double pageW = doc.Landscape ? 841.89 : 595.28, pageH = doc.Landscape ? 595.28 : 841.89;
            double avail = pageW - 2 * Margin;
            var tables = doc.Header.Concat(doc.Body).Concat(doc.Footer).Where(r => r.Table > 0).GroupBy(r => r.Table)
                .ToDictionary(g => g.Key, g => Layout(g.ToList(), avail));
            var body = doc.Body.SelectMany(r => Wrap(r, avail)).ToList();
            Func<RenderedRow, double> height = r => (r.Table > 0 ? tables[r.Table].Size : Size) * 1.35 + (r.SpaceBefore ? Size : 0);
            double headerH = doc.Header.Sum(height), footerH = doc.Footer.Sum(height);

            var pages = new List<StringBuilder>();
            StringBuilder page = null;
            double y = 0;
            Action newPage = () =>
            {
                page = new StringBuilder();
                pages.Add(page);
                double hy = pageH - Margin;
                foreach (var r in doc.Header) { hy -= height(r); Draw(page, r, hy, tables, avail); }
                double fy = Margin + footerH;
                foreach (var r in doc.Footer) { fy -= height(r); Draw(page, r, fy, tables, avail); }
                y = pageH - Margin - headerH - (headerH > 0 ? Size : 0);
            };
            newPage();
            foreach (var r in body)
            {
                double h = height(r);
                if (y - h < Margin + footerH + (footerH > 0 ? Size : 0)) newPage();
                y -= h;
                Draw(page, r, y, tables, avail);
            }
            WriteFile(stream, pages, pageW, pageH);
        }

        /// <summary>Column widths from the widest text; the font shrinks (down to 5 pt) to fit the page width.</summary>
        private static TableLayout Layout(List<RenderedRow> rows, double avail)
        {
            int n = rows.Max(r => r.Cells.Length);
            var w = new double[n];
            foreach (var r in rows)
                for (int i = 0; i < r.Cells.Length; i++)
                    w[i] = Math.Max(w[i], TextWidth(r.Cells[i], Size, r.Bold) + 6);
            double total = w.Sum(), scale = total > avail ? avail / total : 1;
            var layout = new TableLayout { Size = Math.Max(MinSize, Size * scale), W = w.Select(x => x * scale).ToArray(), X = new double[n] };
            for (int i = 1; i < n; i++) layout.X[i] = layout.X[i - 1] + layout.W[i - 1];
            return layout;
        }

        /// <summary>Splits a plain text line that is wider than the page at spaces.</summary>
        private static IEnumerable<RenderedRow> Wrap(RenderedRow r, double avail)
        {
            if (r.Table > 0 || r.X != null || r.Line || r.Cells.Length != 1 || TextWidth(r.Cells[0], Size, r.Bold) <= avail)
            {
                yield return r;
                yield break;
            }
            string line = "";
            bool first = true;
            foreach (string word in r.Cells[0].Split(' '))
            {
                string next = line.Length == 0 ? word : line + " " + word;
                if (line.Length > 0 && TextWidth(next, Size, r.Bold) > avail)
                {
                    yield return new RenderedRow(line) { Bold = r.Bold, SpaceBefore = first && r.SpaceBefore };
                    first = false;
                    next = word;
                }
                line = next;
            }
            yield return new RenderedRow(line) { Bold = r.Bold, SpaceBefore = first && r.SpaceBefore };
        }

        private static void Draw(StringBuilder sb, RenderedRow r, double y, Dictionary<int, TableLayout> tables, double avail)
        {
            if (r.Line)
            {
                sb.AppendFormat(CultureInfo.InvariantCulture, "0.5 w {0:0.##} {1:0.##} m {2:0.##} {1:0.##} l S\n", Margin, y + Size * 0.9, Margin + avail);
                return;
            }
            TableLayout t = r.Table > 0 ? tables[r.Table] : null;
            double size = t != null ? t.Size : Size;
            for (int i = 0; i < r.Cells.Length; i++)
            {
                string text = r.Cells[i] ?? "";
                if (text.Length == 0) continue;
                double x = 0, w = 0;
                if (t != null) { x = t.X[i] + 2; w = t.W[i] - 4; }
                else if (r.X != null) { x = r.X[i] * Cm; w = r.W[i] * Cm; }
                while (w > 0 && text.Length > 1 && TextWidth(text, size, r.Bold) > w) text = text.Substring(0, text.Length - 1);
                double tw = TextWidth(text, size, r.Bold);
                var align = r.Align != null && i < r.Align.Length ? r.Align[i] : StiTextHorAlignment.Left;
                if (w > 0 && align == StiTextHorAlignment.Right) x += w - tw;
                else if (w > 0 && align == StiTextHorAlignment.Center) x += (w - tw) / 2;
                sb.AppendFormat(CultureInfo.InvariantCulture, "BT /{0} {1:0.##} Tf {2:0.##} {3:0.##} Td ({4}) Tj ET\n",
                    r.Bold ? "F2" : "F1", size, Margin + x, y, Escape(text));
            }
        }

        /// <summary>Escapes a string for a PDF literal; characters outside WinAnsi become '?'.</summary>
        private static string Escape(string s)
        {
            var sb = new StringBuilder();
            foreach (char c in s)
            {
                // Only WinAnsi characters are kept, and every other character prints as '?',
                // because the two standard Helvetica fonts are referenced without being embedded;
                // Stimulsoft's PDF export can embed fonts and keep other Unicode text.
                char e = c >= 32 && c <= 126 || c >= 160 && c <= 255 ? c
                    : c == '€' ? '\x80' : c == '„' ? '\x84' : c == '‘' ? '\x91' : c == '’' ? '\x92' : c == '“' ? '\x93'
                    : c == '”' ? '\x94' : c == '•' ? '\x95' : c == '–' ? '\x96' : c == '—' ? '\x97' : '?';
                if (e == '(' || e == ')' || e == '\\') sb.Append('\\');
                sb.Append(e);
            }
            return sb.ToString();
        }

        private static void WriteFile(Stream stream, List<StringBuilder> pages, double pageW, double pageH)
        {
            var objects = new List<byte[]>
            {
                Bytes("<< /Type /Catalog /Pages 2 0 R >>"),
                Bytes("<< /Type /Pages /Kids [" + string.Join(" ", pages.Select((p, i) => (5 + 2 * i) + " 0 R")) + "] /Count " + pages.Count + " >>"),
                Bytes("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"),
                Bytes("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>")
            };
            for (int i = 0; i < pages.Count; i++)
            {
                objects.Add(Bytes(string.Format(CultureInfo.InvariantCulture,
                    "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.##} {1:0.##}] /Resources << /Font << /F1 3 0 R /F2 4 0 R >> >> /Contents {2} 0 R >>",
                    pageW, pageH, 6 + 2 * i)));
                byte[] content = Bytes(pages[i].ToString());
                objects.Add(Bytes("<< /Length " + content.Length + " >>\nstream\n").Concat(content).Concat(Bytes("\nendstream")).ToArray());
            }
            var offsets = new List<long>();
            var output = new MemoryStream();
            Action<byte[]> put = b => output.Write(b, 0, b.Length);
            put(Bytes("%PDF-1.4\n%\xE2\xE3\xCF\xD3\n"));
            for (int i = 0; i < objects.Count; i++)
            {
                offsets.Add(output.Position);
                put(Bytes((i + 1) + " 0 obj\n"));
                put(objects[i]);
                put(Bytes("\nendobj\n"));
            }
            long xref = output.Position;
            var sb = new StringBuilder("xref\n0 " + (objects.Count + 1) + "\n0000000000 65535 f \n");
            foreach (long o in offsets) sb.Append(o.ToString("0000000000") + " 00000 n \n");
            sb.Append("trailer\n<< /Size " + (objects.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            put(Bytes(sb.ToString()));
            output.Position = 0;
            output.CopyTo(stream);
        }

        /// <summary>One byte per character (the text was already mapped to WinAnsi codes).</summary>
        private static byte[] Bytes(string s) { return s.Select(c => (byte)c).ToArray(); }
    }
}
