namespace Evrolor.Zeiterfassung.Logic.Service
{
    /// <summary>
    /// Has no members yet.
    /// </summary>
    public class ImportService
    {
        public ImportService()
        {
        }
    }
}
