namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// The time-recording copy of an org unit: only its ID and name.
    /// </summary>
    public class OrganisationalUnit
    {
        public int ID { get; set; }
        public string Name { get; set; }
    }
}
