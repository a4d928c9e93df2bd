/*
 * Two modes with fixed values; STANDARD = 0 is the default of an unset field.
 */
namespace Evrolor.Common.Core.Zeiterfassung
{
    public enum PausenabzugArt
    {
        STANDARD = 0,
        JUGENDLICHEN = 1,
    }
}
