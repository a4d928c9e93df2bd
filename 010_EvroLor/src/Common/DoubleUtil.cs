using System;
using System.Globalization;

namespace Evrolor.Common
{
    public class DoubleUtil
    {
        /// <summary>
        /// Double oder Decimal auf angegebene Stellen runden
        /// </summary>
        /// <param name="d"></param>
        /// <param name="dezimalstellen"></param>
        /// <returns></returns>
        public static string getDoubleFormatted(double d, int dezimalstellen = 2)
        {
            // Math.Round rounds midpoints to even by default. "N" with no precision shows the
            // culture's NumberDecimalDigits, so dezimalstellen above that count still display that
            // many digits.
            return Math.Round(d, dezimalstellen).ToString("N", CultureInfo.CurrentUICulture.NumberFormat);
        }

        /// <summary>
        /// Double oder Decimal auf angegebene Stellen runden und Anzahl der Stellen festlegen
        /// </summary>
        /// <param name="d"></param>
        /// <param name="LCID"></param>
        /// <param name="dezimalstellen"></param>
        /// <returns></returns>
        public static string getDoubleFormatted(decimal d, int LCID, int dezimalstellen = 2)
        {
            // A CultureInfo created here has a writable NumberFormat, so the digit count can be
            // set. With a German culture and 2 digits, 1234.5m becomes "1.234,50".
            NumberFormatInfo info = new CultureInfo(LCID).NumberFormat;
            info.NumberDecimalDigits = dezimalstellen;
            d = Math.Round(d, dezimalstellen);
            return String.Format(info, "{0:N}", d);
        }
    }
}
