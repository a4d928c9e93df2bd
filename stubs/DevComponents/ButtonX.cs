// Stand-in for a commercial WinForms control suite: a plain Button with its image before the text, sized to show both.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ButtonX : Button
    {
        private eButtonTextAlignment _textAlignment;

        public ButtonX()
        {
            AutoSize = true;
            ImageAlign = ContentAlignment.MiddleLeft;
            TextImageRelation = TextImageRelation.ImageBeforeText;
        }

        public eButtonColor ColorTable { get; set; }

        public eDotNetBarStyle Style { get; set; }

        public eButtonTextAlignment TextAlignment
        {
            get { return _textAlignment; }
            set
            {
                _textAlignment = value;
                TextAlign = (ContentAlignment)Enum.Parse(typeof(ContentAlignment), "Middle" + value);
            }
        }
    }
}
