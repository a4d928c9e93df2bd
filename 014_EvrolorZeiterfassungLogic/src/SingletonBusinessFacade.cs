/*
 * Holds the single business facade of the process as a lazily created instance with double-checked
 * locking. Its connection string setter builds a new SQL client, points the shared
 * SingletoneDBConnection at the same string and creates an AbsenceManager only when none is set.
 * SetEmptyAmInstance discards the current instance so that the next setter call builds a fresh
 * manager.
 */
using System;
using Evrolor.Zeiterfassung.Database;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Data.DAL;
using EvroLor.Utils.Licence;

namespace Evrolor.Zeiterfassung.Logic
{
    public sealed class SingletonBusinessFacade : AbstractBusinessFacade       
    {
        /// <summary>
        /// Declared volatile so a thread that sees a non-null instance outside the lock sees a
        /// fully constructed object.
        /// </summary>
        private static volatile SingletonBusinessFacade instance;
        private static object syncRoot = new Object();

        private SingletonBusinessFacade()
        {
        }

        public static SingletonBusinessFacade Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null)
                        {
                            instance = new SingletonBusinessFacade();
                        }
                    }

                }

                return instance;
            }
        }

        /// <summary>
        /// Requires Instance to have been read at least once, since it dereferences the field
        /// directly; the old instance's manager is cleared and the field is replaced without taking
        /// syncRoot.
        /// </summary>
        public static void SetEmptyAmInstance()
        {
            instance.UM4Manager = null;
            instance = new SingletonBusinessFacade();
        }

        public string ConnectionString
        {
            get
            {
                return _databaseClient.ConnString;
            }
            set
            {
                _databaseClient = new Database.MsSqlDBClient(value);
                instance.connection = Database.SingletoneDBConnection.Instance;
                instance.connection.connectionString = value;
                // An existing manager is kept, so a caller that wants a manager for a new string
                // must clear UM4Manager first, as AppStart does.
                if (UM4Manager == null)
                    UM4Manager = new EvroLor.AbsenceManagement.AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, value);
                 
            }
      
        }

        public MsSqlDBClient DatabaseClient
        {
            get {
                return _databaseClient;
            }
        }
      
        public SingletoneDBConnection connection { get; set; }
        public void UpdateDatabase()
        {
            // Does nothing while no manager exists; GetMaxClientVersion likewise returns an empty
            // string in that case.
            if (UM4Manager == null)
                return;
            UM4Manager.UpdateDatabase(false);
        }

        public string GetMaxClientVersion()
        {
            if (UM4Manager == null)
                return string.Empty;
            return UM4Manager.GetGlobalParameter("MAX_CLIENT_VERSION", true);
        }

    }
    
}
