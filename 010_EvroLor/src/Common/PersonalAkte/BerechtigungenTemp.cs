/*
 * Holds one loaded right setting for a group, a property area and a context. The KontextItem
 * constructors search these rows, and rows with KontextId 0 match every context of their area.
 */
namespace Evrolor.Common.PersonalAkte
{
    public class BerechtigungenTemp
    {
        public int SicherGruppeId { get; set; }
        public SicherProperty Property { get; set; }
        public int KontextId { get; set; }
        public Berechtigungen Berechtigung { get; set; }
        public bool Value { get; set; }
        public bool IsFounded { get; set; }
    }
}
