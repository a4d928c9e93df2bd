// Stand-in for a commercial WinForms control suite: the enum values the designer sets.
namespace DevComponents.DotNetBar
{
    public enum eButtonColor
    {
        OrangeWithBackground
    }

    public enum eButtonTextAlignment
    {
        Left
    }

    public enum eCornerType
    {
        Square
    }

    public enum eDotNetBarStyle
    {
        Office2010,
        StyleManagerControlled
    }
}
