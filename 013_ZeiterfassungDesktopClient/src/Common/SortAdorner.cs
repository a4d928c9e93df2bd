/*
 * Adorner that draws a small black triangle near the right edge of an element. It points up for
 * ascending and down for descending sort.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;

namespace Zeiterfassung.DesktopClient.Common
{
    public class SortAdorner : Adorner
    {
        private static Geometry ascGeometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z");

        private static Geometry descGeometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z");

        public ListSortDirection Direction { get; private set; }

        public SortAdorner(UIElement element, ListSortDirection dir)
            : base(element)
        {
            this.Direction = dir;
        }
        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);

            // Elements narrower than 20 units get no arrow, since there would be no room beside
            // the content for the 7-unit-wide glyph.
            if (AdornedElement.RenderSize.Width < 20)
                return;

            // Places the 7x4 glyph 15 units from the right edge and centres it vertically; for a
            // 100x25 header the offset is (85, 10).
            TranslateTransform transform = new TranslateTransform(
AdornedElement.RenderSize.Width - 15
               , (AdornedElement.RenderSize.Height - 5) / 2);
            drawingContext.PushTransform(transform);

            Geometry geometry = ascGeometry;
            if (this.Direction == ListSortDirection.Descending)
                geometry = descGeometry;
            drawingContext.DrawGeometry(Brushes.Black, null, geometry);

            // Pop removes the pushed transform so later drawing is not shifted.
            drawingContext.Pop();
        }
    }
}
