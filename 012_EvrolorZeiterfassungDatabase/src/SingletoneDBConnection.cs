/*
 * Holds, for the whole process, the connection string that every query method passes to new
 * SqlConnection. It starts as null, so it must be set before the first query.
 */
using System;


namespace Evrolor.Zeiterfassung.Database
{
    public class SingletoneDBConnection
    {
        private static volatile SingletoneDBConnection instance;
        private static object syncRoot = new Object();
        public string connectionString { get; set; } = null;

        private SingletoneDBConnection() {  }

        public static SingletoneDBConnection Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        // Checked again under the lock so that concurrent first calls share one
                        // instance.
                        if (instance == null) instance = new SingletoneDBConnection();
                    }
                }

                return instance;
            }
        }
    }
}
