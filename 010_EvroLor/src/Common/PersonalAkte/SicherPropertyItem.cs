namespace Evrolor.Common.PersonalAkte
{
    /// <summary>
    /// A secured area in the rights dialog; sicherPropertySelected is the one chosen (null while
    /// none is).
    /// </summary>
    public class SicherPropertyItem
    {
        public static SicherPropertyItem sicherPropertySelected;

        public SicherProperty Item { get; set; }
    }
}
