/*
 * Search filter for groups: text, text scope, member count and group type.
 */
namespace Evrolor.Common.Core
{
    public class GruppenSuchkriterien
    {
        /// <summary>
        /// Starts as an empty string rather than null.
        /// </summary>
        public string Text { get; set; } = "";
        public bool NurInBezeichnung { get; set; }
        public int AnzahlMitarbeiter { get; set; }
        public GruppenTyp Typ { get; set; }

    }
}
