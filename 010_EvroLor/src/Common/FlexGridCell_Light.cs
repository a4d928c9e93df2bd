/*
 * Holds the display data of one grid cell: a link ID, internal text, tooltip and brushes.
 * KeyKeyDictionary stores these cells and sorts them by InternalString.
 */
using System.Windows.Media;

namespace Evrolor.Common
{
    public class FlexGridCell_Light
    {
        public ulong LinkId { get; set; }
        public string InternalString { get; set; }
        public string CellToolTip { get; set; }
        public int CellToolTipType { get; set; }	
        public Brush Background { get; set; }
        public Brush ForeColor { get; set; }
        /// <summary>
        /// The optional comment becomes InternalString, which is the key KeyKeyDictionary uses when
        /// sorting by Value.
        /// </summary>
        public FlexGridCell_Light(ulong linkId, string comment = null)
        {
            LinkId = linkId;
            InternalString = comment;
        }

        public FlexGridCell_Light()
        { }
    }
}
