/*
 * Enum with three members; Hierarchisch is the default value 0.
 */
namespace EvroLor.Common
{
    public enum EnumAbtAuswahlHierarchisch
    {
        Hierarchisch,
        Einzeln,
        Null
    }
}
