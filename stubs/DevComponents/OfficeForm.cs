// Stand-in for a commercial WinForms control suite: a plain Form.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class OfficeForm : Form
    {
        public bool EnableGlass { get; set; }
    }
}
