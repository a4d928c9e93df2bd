namespace Evrolor.Common.PersonalAkte
{
    /// <summary>
    /// One value of a document type.
    /// </summary>
    public class PropertyWerte
    {
        public int PropertyWerteId { get; set; }
        public string Name { get; set; }
    }
}
