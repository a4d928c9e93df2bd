/*
 * Two contexts: GlobaleEinstellungen is 0, UserPersonalAkteSicherheit implicitly 1.
 */
namespace Evrolor.Common.PersonalAkte
{

    public enum TabPersonalAkteSicherheitKontext
    {
        GlobaleEinstellungen = 0,
        UserPersonalAkteSicherheit
    }
}
