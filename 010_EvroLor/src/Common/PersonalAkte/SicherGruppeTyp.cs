/*
 * Tells a user from a group: User is 0, Gruppe implicitly 1.
 */
namespace Evrolor.Common.PersonalAkte
{

    public enum SicherGruppeTyp
    {
        User = 0,
        Gruppe
    }
}
