/*
 * Null is 0, and the rest count up from Name = 1 to AnderungVersion = 5.
 */
namespace Evrolor.Common.PersonalAkte
{

    public enum SystemDocTyp
    {
        Null = 0,
        Name = 1,
        DokumentTyp,
        ErstelltDatum,
        ErstellterUserId,
        AnderungVersion
    }
}
