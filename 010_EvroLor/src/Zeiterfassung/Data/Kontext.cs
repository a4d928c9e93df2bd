namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// A reference to a context: its kind and id.
    /// </summary>
    public class Kontext
    {
        public KontextTyp Typ { get; set; }
        public ulong Id { get; set; }
    }
}
