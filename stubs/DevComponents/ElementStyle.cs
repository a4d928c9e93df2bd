// Stand-in for a commercial WinForms control suite: the style settings the designer sets on a label's background and a text box's border.
namespace DevComponents.DotNetBar
{
    public class ElementStyle
    {
        public string Class { get; set; }

        public eCornerType CornerType { get; set; }
    }
}
