namespace Evrolor.Common.PersonalAkte
{
    /// <summary>
    /// A folder of the personnel files.
    /// </summary>
    public class Folder
    {
        public int FolderId { get; set; }
        public string Name { get; set; }
    }
}
