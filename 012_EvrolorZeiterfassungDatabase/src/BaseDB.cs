using System;
using System.Data;
using System.Data.SqlClient;
using Evrolor.Common;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using System.Data.SqlTypes;

namespace Evrolor.Zeiterfassung.Database
{
    public abstract class BaseDB
    {
        #region Constants
        public const string SQL_SELECT_SCOPE_IDENTITY = ";SELECT SCOPE_IDENTITY()";
        /// <summary>
        /// The value is in seconds, which makes five minutes.
        /// </summary>
        public const int MyCommandTimeout = 300; //standard für sql-comannds ist 30 sekunden, das ist zu kurz für die abfragen
        #endregion

        #region Methoden - Public
        /// <summary>
        /// Wandelt einen Wert, der über OBDC geladen wurde, in einen Enumwert um.
        /// </summary>
        /// <param name="input"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        public static AppGeretTyp ToAppGeretTyp(object input, AppGeretTyp defaultValue)
        {
            AppGeretTyp appGeraetTyp;
            try
            {
                // defaultValue is used only when input is not a string, e.g. DBNull. A string that
                // names no member gives the enum's zero value, because TryParse sets that on
                // failure.
                Enum.TryParse((string)input, out appGeraetTyp);
            }
            catch
            {
                appGeraetTyp = defaultValue;
            }
            return appGeraetTyp;
        }


        #endregion

        #region Methoden - Internal
        /// <summary>
        /// Leerstrings in SQL-Datenbanken sind inkonsistent.
        /// Oft muss man Empty Strings überprüfen
        /// </summary>
        /// <param name="value"></param>
        /// <param name="nullCaseValue"></param>
        /// <returns></returns>
        internal static object CheckNull(object value, object nullCaseValue)
        {
            object result = null;
            // Only DBNull is replaced. A C# null is passed through as null.
            if (value == DBNull.Value)
            {
                result = nullCaseValue;
            }
            else
            {
                result = value;
            }
            return result;
        }
        /// <summary>
        /// Für Insert-Kommandos
        /// </summary>
        /// <param name="command"></param>
        internal static void AddTrackingDataInsert(SqlCommand command, Mitarbeiter ersteller = null)
        {
            // ersteller != null funktipniert nicht z.B. beim BatchjobLoadTimestampFromUserManager
            Mitarbeiter currentMitarbitern = LoginDB.ErmittleEingeloggtenMitarbeiter();
            // The logged-in employee is always looked up first. An explicit ersteller then
            // replaces that employee.
            if (ersteller != null)
            {
                currentMitarbitern = ersteller;
            }
            // A new row gets the same user and the same timestamp for both creation and change.
            UInt64 erstelltVonId = currentMitarbitern.ID;
            UInt64 geaendertVonId = currentMitarbitern.ID;
            DateTimeOffset date = DateTimeOffset.Now;
            // The command text must use exactly these parameter names. Calling this twice on the
            // same command adds the parameters twice.
            command.Parameters.Add("@ERSTELLT_USER_ID", SqlDbType.BigInt).Value = erstelltVonId; //Datetime2 ignoriert Zeitzonen!
            command.Parameters.Add("@ERSTELLT_DATUM", SqlDbType.DateTimeOffset).Value = date;
            command.Parameters.Add("@GEAENDERT_USER_ID", SqlDbType.BigInt).Value = geaendertVonId;
            command.Parameters.Add("@GEAENDERT_DATUM", SqlDbType.DateTimeOffset).Value = date;
        }
        /// <summary>
        /// z.B. für ErstelltDatum bei Election
        /// </summary>
        /// <param name="command"></param>
        internal static void AddTrackingDataInsertOnly(SqlCommand command)
        {
            // Sets only the creation fields, for statements that have no change columns.
            Mitarbeiter currentMitarbitern = LoginDB.ErmittleEingeloggtenMitarbeiter();
            UInt64 erstelltVonId = currentMitarbitern.ID;
            DateTimeOffset date = DateTimeOffset.Now;
            command.Parameters.Add("@ERSTELLT_USER_ID", SqlDbType.BigInt).Value = erstelltVonId; //Datetime2 ignoriert Zeitzonen!
            command.Parameters.Add("@ERSTELLT_DATUM", SqlDbType.DateTimeOffset).Value = date;
        }
        /// <summary>
        /// Für Update-Kommandos, ergänzt die Spalten um geaendert_zeit, geaendert_user_id
        /// </summary>
        /// <param name="command"></param>
        internal static void AddTrackingDataUpdate(SqlCommand command)
        {
            // Sets only the change fields, so the creation user and date of the row stay as they
            // are.
            Mitarbeiter currentMitarbitern = LoginDB.ErmittleEingeloggtenMitarbeiter();
            UInt64 geaendertVonId = currentMitarbitern.ID;
            DateTimeOffset date = DateTimeOffset.Now;
            command.Parameters.Add("@GEAENDERT_USER_ID", SqlDbType.BigInt).Value = geaendertVonId;  //Datetime2 ignoriert Zeitzonen
            command.Parameters.Add("@GEAENDERT_DATUM", SqlDbType.DateTimeOffset).Value = date;
        }

        #endregion
    }
}
