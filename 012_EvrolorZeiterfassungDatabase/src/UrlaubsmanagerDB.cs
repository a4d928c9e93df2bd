/*
 * Passes global parameter reads and writes straight through to the am member of the SingletoneUM4
 * instance, returning its string value or bool result unchanged.
 */
using System.Data.SqlClient;

namespace Evrolor.Zeiterfassung.Database
{
    public class UrlaubsmanagerDB
    {
        /// <summary>
        /// Liest einen globalen Parameter aus der Parametertabelle aus
        /// </summary>
        /// <returns></returns>
        public static string GetGlobalParameter(string parametar)
        {
            string parameterWert = SingletoneUM4.Instance.am.GetGlobalParameter(parametar, true);

            return parameterWert;
        }

        public static bool SetGlobalParameter(string key, string value)
        {
            return SingletoneUM4.Instance.am.SetGlobalParameter(key, value);
        }
    }
}
