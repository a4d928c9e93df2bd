/*
 * Lists the kinds of value a property can hold, numbered from 1, so default(PropertyDataTyp) is 0
 * and matches no member. Each member's Description holds a text key.
 */
using System.ComponentModel;

namespace Evrolor.Common.PersonalAkte
{
    public enum PropertyDataTyp
    {
        [Description("DataTypBoolean")]
        Boolean = 1,
        [Description("DataTypNumer")]
        Numer = 2,
        [Description("DataTypText")]
        Text = 3,
        [Description("DataTypDatum")]
        Datum = 4,
        [Description("DataTypWerkList")]
        WerkList = 5
    }
}
