using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace EvroLor.Utils
{
    public static class EnumUtil
    {
        /// <summary>
        /// The text of the member's [Description] attribute, or the member name when it has none,
        /// e.g. UM4GlobaleEinstellung.ROUND_LEAVE gives "ROUND_LEAVE".
        /// </summary>
        public static string Description(this Enum value)
        {
            if (value == null)
                return string.Empty;

            var field = value.GetType().GetField(value.ToString());
            var attribute = field == null
                ? null
                : (DescriptionAttribute)Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute));

            return attribute != null ? attribute.Description : value.ToString();
        }

        /// <summary>
        /// Every member of the enum type with its description, in declaration value order.
        /// </summary>
        public static IEnumerable<ValueDescription> GetAllValuesAndDescriptions(Type enumType)
        {
            return Enum.GetValues(enumType).Cast<Enum>()
                .Select(e => new ValueDescription { Value = e, Description = e.Description() })
                .ToList();
        }
    }

    /// <summary>
    /// One enum member and its description, e.g. for a combo box bound through
    /// EnumToCollectionConverter.
    /// </summary>
    public class ValueDescription
    {
        public object Value { get; set; }
        public string Description { get; set; }
    }
}
