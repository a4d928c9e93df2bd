using System;

namespace EvroLor.Utils.Data.BL
{
    public static class SqlUtil
    {
        /// <summary>
        /// The value for a SqlParameter: DBNull.Value for null (also an empty Nullable), else the
        /// value itself.
        /// </summary>
        public static object ConvertToDbNull(object value)
        {
            return value ?? DBNull.Value;
        }
    }
}
