using System;
using System.Globalization;

namespace Evrolor.Common
{
    /// <summary>
    /// Values written into the path of an application link (aze://local/...): formatted in the
    /// invariant culture and escaped for a URI, e.g. a date in the "o" format keeps its offset
    /// as %2B01%3A00.
    /// </summary>
    public static class SerializationUtil
    {
        public static string SerializeForUrl(this long value, string format)
        {
            return Uri.EscapeDataString(value.ToString(format, CultureInfo.InvariantCulture));
        }

        public static string SerializeForUrl(this DateTimeOffset value, string format)
        {
            return Uri.EscapeDataString(value.ToString(format, CultureInfo.InvariantCulture));
        }
    }
}
