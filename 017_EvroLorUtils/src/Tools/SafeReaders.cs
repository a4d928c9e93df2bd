/*
 * Each reader looks the column up by name inside a try, so any exception from the lookup (an
 * unknown column, most of all) goes to its catch block instead of up to the caller. It then turns
 * DBNull or the value into the wanted type, mostly through its trimmed text. The boolean readers
 * share ParseBoolean, and the OrError readers share Missing. Nothing is cached, so every call
 * reads the reader's current row again, and the reader must already stand on a row.
 */
using System;
using System.Data;
using EvroLor.Utils.Data.BL;

namespace EvroLor.DataManagement
{
    /// <summary>
    /// Readers for one named column of the current row, as extension methods
    /// (reader.GetValueAsString("col")). They behave as the AbsenceManager's own SafeReaders:
    /// the plain variants give null (and log a missing column), OrDefault gives the default,
    /// OrError throws for NULL, a wrong value or a missing column. Numbers are parsed from the
    /// text form with the current culture; booleans accept 0/1/False/True.
    /// </summary>
    public static class SafeReaders
    {
        /// <summary>
        /// The value's text is trimmed and then parsed, so " 42 " gives 42. "-5" and "4.5" give
        /// null without a log line, because only a failed lookup reaches the catch and gets logged.
        /// </summary>
        public static ulong? GetValueAsUlong(this DataTableReader dr, string key)
        {
            try
            {
                object obj = dr[key];
                if (obj is DBNull)
                    return null;
                ulong check;
                return ulong.TryParse(obj.ToString().Trim(), out check) ? check : (ulong?)null;
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsUlong; Missing value: " + key);
                return null;
            }
        }

        /// <summary>
        /// The empty catch sends a failed lookup on to the same throw as a NULL or unparsable
        /// value, so all three end in one DataException, "Missing value: key", and nothing is
        /// logged.
        /// </summary>
        public static ulong GetValueAsUlongOrError(this DataTableReader dr, string key)
        {
            try
            {
                object obj = dr[key];
                ulong check;
                if (!(obj is DBNull) && ulong.TryParse(obj.ToString().Trim(), out check))
                    return check;
            }
            catch (Exception)
            {
            }
            throw Missing(key);
        }

        public static int? GetValueAsInteger(this DataTableReader dr, string key)
        {
            try
            {
                object obj = dr[key];
                if (obj is DBNull)
                    return null;
                int check;
                // Parsing goes through the text, so a decimal column holding 3.00 gives the text
                // "3.00", which int.TryParse rejects: the result is null, not 3.
                return int.TryParse(obj.ToString().Trim(), out check) ? check : (int?)null;
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsInteger; Missing value: " + key);
                return null;
            }
        }

        /// <summary>
        /// The lookup gets its own try so that only its failure is caught. A NULL or unparsable
        /// value then throws the same Missing exception, and neither case is logged.
        /// </summary>
        public static int GetValueAsIntegerOrError(this DataTableReader dr, string key)
        {
            object obj;
            try
            {
                obj = dr[key];
            }
            catch (Exception)
            {
                throw Missing(key);
            }
            int check;
            if (obj is DBNull || !int.TryParse(obj.ToString().Trim(), out check))
                throw Missing(key);
            return check;
        }

        public static int GetValueAsIntegerOrDefault(this DataTableReader dr, string key, int defaultValue = 0)
        {
            try
            {
                object obj = dr[key];
                int check;
                // NULL and text that is not an integer both give defaultValue, so 7 comes back for
                // a NULL when the caller passes 7.
                if (obj is DBNull || !int.TryParse(obj.ToString().Trim(), out check))
                    return defaultValue;
                return check;
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsIntegerOrDefault; Missing value: " + key);
                return 0;
            }
        }

        public static decimal? GetValueAsDecimal(this DataTableReader dr, string key)
        {
            try
            {
                object obj = dr[key];
                if (obj is DBNull)
                    return null;
                // Convert.ToDecimal converts numeric values directly and parses strings with the
                // current culture. A value it cannot convert throws; the catch logs that as a
                // missing value and returns null.
                return Convert.ToDecimal(obj);
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsDecimal; Missing value: " + key);
                return null;
            }
        }

        public static decimal GetValueAsDecimalOrError(this DataTableReader dr, string key)
        {
            try
            {
                object obj = dr[key];
                if (obj is DBNull)
                    throw Missing(key);
                return Convert.ToDecimal(obj);
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsDecimalOrError; Value " + key + " was not a valid decimal value");
                throw new DataException("Value " + key + " was not a valid decimal value");
            }
        }

        public static DateTime? GetValueAsDateTime(this DataTableReader dr, string key)
        {
            try
            {
                // GetOrdinal throws for an unknown column name, which falls through to the general
                // catch (logged, null).
                int index = dr.GetOrdinal(key);
                if (dr.IsDBNull(index))
                    return null;
                return dr.GetDateTime(index);
            }
            catch (InvalidCastException ex)
            {
                AppLogManager.Error(ex, "GetValueAsDateTime; Not a true datetime: " + key);
                DateTime check;
                return DateTime.TryParse(dr[key].ToString().Trim(), out check) ? check : (DateTime?)null;
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsDateTime; Missing value: " + key);
                return null;
            }
        }

        public static DateTime GetValueAsDateTimeOrError(this DataTableReader dr, string key)
        {
            int index;
            try
            {
                index = dr.GetOrdinal(key);
            }
            catch (Exception)
            {
                throw Missing(key);
            }
            // A NULL throws without a log line. Only a failed cast is logged, and any other
            // exception from GetDateTime reaches the caller unchanged.
            if (dr.IsDBNull(index))
                throw Missing(key);
            try
            {
                return dr.GetDateTime(index);
            }
            catch (InvalidCastException ex)
            {
                AppLogManager.Error(ex);
                DateTime check;
                if (!DateTime.TryParse(dr[key].ToString().Trim(), out check))
                    throw new DataException("Value " + key + " was not a valid DateTime");
                return check;
            }
        }

        public static bool? GetValueAsBoolean(this DataTableReader dr, string key)
        {
            try
            {
                object obj = dr[key];
                if (obj is DBNull)
                    return null;
                return ParseBoolean(obj);
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsBoolean; Missing value: " + key);
                return null;
            }
        }

        public static bool GetValueAsBooleanOrError(this DataTableReader dr, string key)
        {
            object obj;
            try
            {
                obj = dr[key];
            }
            catch (Exception)
            {
                throw Missing(key);
            }
            // Text that ParseBoolean does not know, such as "yes", gives null here and therefore
            // also throws Missing.
            bool? value = obj is DBNull ? null : ParseBoolean(obj);
            if (!value.HasValue)
                throw Missing(key);
            return value.Value;
        }

        public static bool GetValueAsBooleanOrDefault(this DataTableReader dr, string key, bool defaultValue = false)
        {
            try
            {
                object obj = dr[key];
                if (obj is DBNull)
                    return defaultValue;
                // Unknown text falls back to defaultValue, just as NULL does.
                return ParseBoolean(obj) ?? defaultValue;
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsBooleanOrDefault; Missing value: " + key);
                return false;
            }
        }

        /// <summary>The text of the value; an empty string for NULL and for a missing column.</summary>
        public static string GetValueAsString(this DataTableReader dr, string key)
        {
            try
            {
                return dr[key].ToString();
            }
            catch (Exception)
            {
                AppLogManager.Important("GetValueAsString; Missing value: " + key);
                return string.Empty;
            }
        }

        private static bool? ParseBoolean(object obj)
        {
            // The text is trimmed and upper-cased with the invariant culture, so " true", "True"
            // and "TRUE" all give true. A bit column's value turns into "True" or "False" through
            // ToString and is matched too.
            switch (obj.ToString().Trim().ToUpperInvariant())
            {
                case "0":
                case "FALSE":
                    return false;
                case "1":
                case "TRUE":
                    return true;
                // Anything else, such as "2" or "yes", gives null, which each caller maps to its
                // own null, default or exception.
                default:
                    return null;
            }
        }

        /// <summary>
        /// The exception is only built here, and the callers throw it, so the stack trace starts at
        /// the caller's throw.
        /// </summary>
        private static DataException Missing(string key)
        {
            return new DataException("Missing value: " + key);
        }
    }
}
