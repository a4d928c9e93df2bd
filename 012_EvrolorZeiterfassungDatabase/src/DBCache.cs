/*
 * Holds process-wide cached lookup data for the database layer in a single lazily created
 * instance.
 */
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using System;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Database
{
    public class DBCache
    {
        /// <summary>
        /// The field is volatile so that a reference assigned inside the lock is seen by threads
        /// taking the unlocked fast path.
        /// </summary>
        static volatile DBCache instance;
        private static object syncRoot = new System.Object();
        public object AZDef_lock = new System.Object();
        public Dictionary<string, List<ArbeitszeitDefinition>> AZDefinitionenDerWochentage { get; set; } = new Dictionary<string, List<ArbeitszeitDefinition>>();
        public List<KeyValuePair<UInt64, List<PausenabzugDefinition>>> PauseDefinitioCache = new List<KeyValuePair<UInt64, List<PausenabzugDefinition>>>();
        public TimeTableEntry LastCheckOfUser { get; set; } = null;
        public bool IsLastCheckOfUserFounded = false;
        public TimeTableEntry LastStampOfUser { get; set; } = null;
        public bool IsLastStampOfUserFounded = false;
        public TimeSpan time = new TimeSpan();
        public int count = 0;
        DBCache() { }
        /// <summary>
        /// Uses double-checked locking: the second null check inside the lock stops two threads
        /// that both saw null from each creating an instance.
        /// </summary>
        public static DBCache Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null)
                        {
                            instance = new DBCache();
                        }
                    }
                }
                return instance;
            }
        }

        /// <summary>
        /// Drops every cached entry at once. The next Instance access builds a new, empty DBCache.
        /// </summary>
        public static void ResetZEGlobalcacheDB()
        {
            instance = null;
        }
    }
}
