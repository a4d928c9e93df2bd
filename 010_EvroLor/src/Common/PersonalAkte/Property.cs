using System.Collections.Generic;

namespace Evrolor.Common.PersonalAkte
{
    /// <summary>
    /// A property a personnel file can carry, and the value one file holds for it.
    /// AllPropertys holds every known property.
    /// </summary>
    public class Property
    {
        public static List<Property> AllPropertys { get; } = new List<Property>();

        public Property(int propertyId, object value)
        {
            PropertyId = propertyId;
            Value = value;
        }

        public int PropertyId { get; set; }
        public string Name { get; set; }
        public object Value { get; set; }
    }
}
