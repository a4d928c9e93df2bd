namespace Evrolor.Common.PersonalAkte
{
    /// <summary>
    /// A security group of the personnel files; userSicherGruppeSelected is the group chosen in
    /// the rights dialog (null while none is).
    /// </summary>
    public class SicherGruppe
    {
        public static SicherGruppe userSicherGruppeSelected;

        public int SicherGruppeId { get; set; }
    }
}
