// Stand-in for a commercial WinForms control suite: a plain Label that wraps at its width and draws its symbol as a coloured disc.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class LabelX : Label
    {
        private readonly ElementStyle _backgroundStyle = new ElementStyle();

        public ElementStyle BackgroundStyle
        {
            get { return _backgroundStyle; }
        }

        public eDotNetBarStyle Style { get; set; }

        public string Symbol { get; set; }

        public Color SymbolColor { get; set; }

        public float SymbolSize { get; set; }

        public bool WordWrap { get; set; }

        private int SymbolWidth
        {
            get { return string.IsNullOrEmpty(Symbol) ? 0 : (int)SymbolSize + 6; }
        }

        /// <summary>With WordWrap the label keeps its width and grows in height; the symbol stands left of the text.</summary>
        public override Size GetPreferredSize(Size proposedSize)
        {
            Size text = TextRenderer.MeasureText(Text, Font, new Size(WordWrap ? Math.Max(1, Width - SymbolWidth - Padding.Horizontal) : 0, 0),
                WordWrap ? TextFormatFlags.WordBreak : TextFormatFlags.SingleLine);
            return new Size(WordWrap ? Width : text.Width + SymbolWidth + Padding.Horizontal, Math.Max(text.Height, SymbolWidth) + Padding.Vertical);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Rectangle area = new Rectangle(SymbolWidth + Padding.Left, Padding.Top, Width - SymbolWidth - Padding.Horizontal, Height - Padding.Vertical);
            TextRenderer.DrawText(e.Graphics, Text, Font, area, ForeColor, TextFormatFlags.Left | (WordWrap ? TextFormatFlags.WordBreak : TextFormatFlags.SingleLine));
            if (SymbolWidth > 0)
                using (Brush brush = new SolidBrush(SymbolColor))
                    e.Graphics.FillEllipse(brush, Padding.Left, Padding.Top, SymbolSize, SymbolSize);
        }
    }
}
