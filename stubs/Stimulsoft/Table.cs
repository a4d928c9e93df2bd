// Stand-in for a commercial report engine: a table whose cells are laid out row by row in Components.
using Stimulsoft.Base.Drawing;
using Stimulsoft.Report.Components;

namespace Stimulsoft.Report.Components.Table
{
    public class StiTableCell : StiText
    {
        public StiSolidBrush Brush { get; set; }
        public bool WordWrap { get; set; }
    }

    public class StiTable : StiContainer
    {
        public int ColumnCount { get; set; }
        public int RowCount { get; set; }
        public int HeaderRowsCount { get; set; }
        public int FooterRowsCount { get; set; }

        /// <summary>Fills Components with RowCount x ColumnCount empty cells, row by row.</summary>
        public void CreateCell()
        {
            Components.Clear();
            double width = ColumnCount > 0 ? Width / ColumnCount : 0;
            for (int r = 0; r < RowCount; r++)
                for (int c = 0; c < ColumnCount; c++)
                    Components.Add(new StiTableCell { Name = Name + "_Cell" + (r * ColumnCount + c + 1), Left = c * width, Width = width });
        }
    }
}
