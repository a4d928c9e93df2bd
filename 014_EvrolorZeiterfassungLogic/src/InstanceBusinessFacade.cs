using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Logic;
using System;
using EvroLor.AbsenceManagement;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils.Data.BL;

namespace Evrolor.Zeiterfassung.Logic
{
    /// <summary>
    /// Klasse für die Zeiterfassung-Business-Operationen für private Session-Instanzen (Remoting)
    /// </summary>
    public sealed class InstanceBusinessFacade : AbstractBusinessFacade
    {
        /// <summary>
        /// Konstruktor für einen Instanz-Business-Facade
        /// </summary>
        /// <param name="connectionString">Der Connection-String der zu verwenden ist</param>
        public InstanceBusinessFacade(string connectionString)
        {           
            // The database client and the absence manager are built from the same connection
            // string, so both work against one database. The absence manager is set to the
            // MsSql2012 engine.
            this._databaseClient = new MsSqlDBClient(connectionString);
            this.UM4Manager = new AbsenceManager(EvroLor.DataManagement.DbEngine.MsSql2012, connectionString);
        }
    }
}
