using System;

using EvroLor.AbsenceManagement;
namespace Evrolor.Zeiterfassung.Database
{
    public class SingletoneUM4

    {

        private static volatile SingletoneUM4 instance;
        private static object syncRoot = new Object();
        /// <summary>
        /// Stays null until a caller assigns it, and both static methods dereference it, so it must
        /// be set before they are called.
        /// </summary>
        public AbsenceManager am { get; set; } = null;

        private SingletoneUM4()
        {

        }

        public static SingletoneUM4 Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        // Checked again inside the lock because another thread may have created
                        // the instance while this one waited.
                        if (instance == null)
                        {
                            instance = new SingletoneUM4();
                           
                        }
                    }
                }

                return instance;
            }
        }


        public static void UpdateDatabase()
        {
            Instance.am.UpdateDatabase(false);
        }
        public static string GetMaxClientVersion()
        {
            return Instance.am.GetGlobalParameter("MAX_CLIENT_VERSION", true);
        }

    }
}
