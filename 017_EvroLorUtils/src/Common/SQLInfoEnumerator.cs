using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Sql;

// The callers (the connection dialogs) import only EvroLor.Common for this class.
namespace EvroLor.Common
{
    /// <summary>
    /// Lists the SQL Servers announced in the local network.
    /// </summary>
    public class SQLInfoEnumerator
    {
        /// <summary>
        /// Returns one name per server, "SERVER" or "SERVER\INSTANCE". The list is empty when
        /// nothing answers or the runtime cannot search (Mono does not implement the search);
        /// the server box still takes a typed name.
        /// </summary>
        public string[] EnumerateSQLServersDatabases()
        {
            var result = new List<string>();

            try
            {
                DataTable servers = SqlDataSourceEnumerator.Instance.GetDataSources();

                foreach (DataRow row in servers.Rows)
                {
                    string server = row["ServerName"].ToString();
                    string instance = row["InstanceName"].ToString();

                    string name = string.IsNullOrEmpty(instance) ? server : server + "\\" + instance;
                    if (!result.Contains(name))
                        result.Add(name);
                }
            }
            catch (Exception)
            {
            }

            return result.ToArray();
        }
    }
}
