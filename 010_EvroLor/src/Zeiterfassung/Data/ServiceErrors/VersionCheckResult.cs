/*
 * The result of a version check: OK = 0, with failures at 11, 21 and 31.
 */
namespace Evrolor.Zeiterfassung.Data.ServiceErrors
{
    public enum VersionCheckResult
    {
        OK = 0,
        ClientTooOld = 11,
        ServerTooOld = 21,
        InvalidVersion = 31
    }
}
