/*
 * Folder kinds: Gemeinsam is 0, and Individual follows implicitly as 1.
 */
namespace Evrolor.Common.PersonalAkte
{
    public enum FolderTyp
    {
        Gemeinsam = 0,
        Individual
    }

    


}
