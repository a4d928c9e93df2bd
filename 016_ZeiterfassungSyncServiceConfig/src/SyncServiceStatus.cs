namespace Zeiterfassung.SyncServiceConfig
{
    /// <summary>
    /// Result type of the log reader in wndLiveLog. The reader sets no result, so this carries
    /// nothing.
    /// </summary>
    public class SyncServiceStatus
    {
    }
}
