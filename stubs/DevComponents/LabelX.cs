// Stand-in for a commercial WinForms control suite: a plain Label.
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
    }
}
