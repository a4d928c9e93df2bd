// Stand-in for a commercial report engine: brushes, borders and pen styles that components carry.
using System.Drawing;

namespace Stimulsoft.Base.Drawing
{
    public class StiSolidBrush
    {
        public StiSolidBrush(Color color) { Color = color; }
        internal Color Color { get; }
    }

    public enum StiBorderSides { All, Bottom }

    public enum StiPenStyle { Solid }

    public class StiBorder
    {
        internal StiBorder() { }

        public StiBorder(StiBorderSides side, Color color, double size, StiPenStyle style)
        {
            Side = side; Color = color; Style = style; // the stand-in draws no borders, so the width is not kept
        }

        public StiBorderSides Side { get; set; }
        public Color Color { get; set; } = Color.Black;
        public StiPenStyle Style { get; set; }
    }
}
