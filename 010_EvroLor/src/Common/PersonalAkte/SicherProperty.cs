/*
 * Numbers five areas from 0, each with a Description text key.
 */
using System.ComponentModel;
namespace Evrolor.Common.PersonalAkte
{

    public enum SicherProperty
    {
        [Description("SicherPropertyFolders")]
        Folders = 0,
        [Description("SicherPropertyPropertys")]
        Propertys = 1,
        [Description("SicherPropertyDokumentTyps")]
        DokumentTyps = 2,
        /// <summary>
        /// This member has the same name as its enum, and its key ends in SicherGruppen, not
        /// SicherProperty.
        /// </summary>
        [Description("SicherPropertySicherGruppen")]
        SicherProperty = 3,
        [Description("SicherPropertyChangeHistory")]
        ChangeHistory = 4
    }
}
