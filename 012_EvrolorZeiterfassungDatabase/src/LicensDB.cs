/*
 * Counts the users who can log in: those with a non-empty password, a non-empty ntsid or a
 * positive isoCardId, limited to userID > 0 and visible = '1'. GetUsedActiveUserCount runs this
 * query on a new connection built from the shared connection string and returns the count. Errors
 * are logged and rethrown wrapped.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data.Exceptions;
using System;
using System.Data.SqlClient;

namespace Evrolor.Zeiterfassung.Database {
    public class LicensDB : BaseDB {

        /// <summary>
        /// Any one of the three login criteria is enough to count a user.
        /// </summary>
        private static String SQL_SELECT_COUNT_AKTIVE_BENUTZER = "SELECT Count(*) AS activeUserCount FROM [User]"
                                                                        + " WHERE ((loginPassword IS NOT NULL AND LEN(loginPassword) > 0)"
                                                                        + " OR (ntsid IS NOT NULL AND LEN(ntsid) > 0)"
                                                                        + " OR isoCardId > 0) AND userID > 0"
                                                                        + " AND visible = '1'"
                                                                        ;

        
        public static int GetUsedActiveUserCount() {
            // Stays -1 if no row comes back or the column is DBNull.
            int retVal = -1;
            SqlCommand cmd = new SqlCommand();
            cmd.CommandTimeout = MyCommandTimeout;
            SqlConnection conn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try {
                SqlDataReader rdr;
                EvroLor.Common.Cryptor c = new EvroLor.Common.Cryptor();
                cmd.Connection = conn;
                cmd.CommandText = SQL_SELECT_COUNT_AKTIVE_BENUTZER;
                conn.Open();
                rdr = cmd.ExecuteReader();
                if (rdr.HasRows) {
                    while (rdr.Read()) {
                        Object obj = rdr["activeUserCount"];
                        if ((obj != null) && (!(obj == DBNull.Value))) {
                            // COUNT(*) returns a SQL int, so the value unboxes directly to int.
                            int count = (int)obj;
                            retVal = count;
                        }
                        // Only the first row is read.
                        break;
                    }
                }

            } catch (Exception ex) {
                AppLogManager.Error(ex, LogAppModul.ZE);
                // Carries a message key, with the original exception as inner.
                throw new Evrolor.Zeiterfassung.Data.Exceptions.ApplicationException("MsgFehlerBeiZaehlenAktiveBenutzer", ex);
            } finally {
                conn.Close();
            }
            return retVal;
        }

    }
}
