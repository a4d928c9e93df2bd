/*
 * Ways an ErrorManager can show errors; MessageBox opens FormError.
 */
namespace EvroLor.ErrorManagement
{
    public enum HandlingOption
    {
        Log             = 0,
        MessageBox      = 1
    }
}
