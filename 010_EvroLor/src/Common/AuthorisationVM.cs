namespace Evrolor.Common
{
    /// <summary>
    /// An extra right (AuthorisationExtra row) and whether the user holds it.
    /// </summary>
    public class AuthorisationVM
    {
        public AuthorisationVM(string id, string description)
        {
            ID = id;
            Description = description;
        }

        public string ID { get; set; }
        public string Description { get; set; }
        public int RightTyp { get; set; }
        public bool Allowed { get; set; }
    }
}
