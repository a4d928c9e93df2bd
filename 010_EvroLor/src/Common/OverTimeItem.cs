/*
 * Declares OverTimeItem, an empty class with only a parameterless constructor.
 */
namespace Evrolor.Common
{
    public class OverTimeItem
    {
        public OverTimeItem()
        {
        }
    }
}
