/*
 * Reads and maintains which Artikel types are assigned to a Kunde, stored as rows of
 * Time_Kunde_Type where removal sets deleted = 1. Two read methods cover both directions of the
 * link, each on its own connection and each skipping entries that load as null. One goes from a
 * type to its Kunden via KundenDB.GetKunde, the other from a Kunde to its types via
 * ZeitTypDB.ErmittleArtikel. Two write methods insert or soft-delete one row per listed type
 * inside a single transaction, using one reused command enlisted in it. Errors are logged, rolled
 * back where a transaction exists, and rethrown as the project's SystemException.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using SystemException = Evrolor.Zeiterfassung.Data.Exceptions.SystemException;

namespace Evrolor.Zeiterfassung.Database
{
    public class KundeTypDB : BaseDB
    {
        public KundeTypDB() : base() { }

        /// <summary>
        /// Selects the active links of one type, excluding deleted rows and non-positive customer
        /// ids; the next constant reads the same link from the customer side.
        /// </summary>
        public const string SQL_SELECT_TYPE_ZUGEORDNETE_KUNDEN = "SELECT kundeId FROM Time_Kunde_Type WHERE Time_Kunde_Type.kundeId > 0 AND Time_Kunde_Type.typeId = @TYPE_ID AND Time_Kunde_Type.deleted = 0";
        public const string SQL_SELECT_KUNDEN_ZUGEORDNETE_TYPE = "SELECT typeId FROM Time_Kunde_Type WHERE Time_Kunde_Type.typeId > 0 AND Time_Kunde_Type.kundeId = @KD_ID AND Time_Kunde_Type.deleted = 0";
        public const string SQL_TYPE_KUNDE_ZUORDNEN = "INSERT INTO Time_Kunde_Type (kundeId, typeId, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) VALUES (@KD_ID, @TYPE_ID, @ERSTELLT_USER_ID, @ERSTELLT_DATUM, @GEAENDERT_USER_ID, @GEAENDERT_DATUM)";
        /// <summary>
        /// Restricted to deleted = 0, so repeating a removal changes no row and keeps the earlier
        /// change stamp.
        /// </summary>
        public const string SQL_TYPE_KUNDE_ZUORDNUNG_ENTFERNEN = "UPDATE Time_Kunde_Type SET deleted = 1, geaendertUserID = @GEAENDERT_USER_ID, geaendertAm = @GEAENDERT_DATUM WHERE deleted = 0 AND kundeId = @KD_ID AND typeId = @TYPE_ID";

        /// <summary>
        /// Returns the Kunden that have the given Artikel assigned as type, loading each by id and
        /// dropping those that load as null. The Artikel's ID is what Time_Kunde_Type stores as
        /// typeId.
        /// </summary>
        public static List<Kunde> ErmittleTypeZugeordneteKunden(Artikel artikel)
        {
            List<Kunde> myResult = new List<Kunde>();

            SqlCommand myCommand = new SqlCommand
            {
                CommandTimeout = MyCommandTimeout
            };
            SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                myCommand.Connection = myConn;

                myCommand.CommandText = SQL_SELECT_TYPE_ZUGEORDNETE_KUNDEN;
                myCommand.Parameters.Add("@TYPE_ID", System.Data.SqlDbType.Int).Value = artikel.ID;
                myConn.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                if (myReader.HasRows == true)
                {
                    while (myReader.Read())
                    {
                        Kunde myKunde;
                        // Requires kundeId to come back as a bigint: the boxed value is unboxed to
                        // Int64 before the conversion to ulong, because a direct unbox to ulong
                        // would throw.
                        ulong myKundeId = (ulong)(Int64)myReader["kundeId"];
                        myKunde = Database.KundenDB.GetKunde(myKundeId);

                        if (myKunde != null)
                        {
                            myResult.Add(myKunde);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                throw new SystemException("ErmittleTypeZugeordneteKunden", e);
            }
            finally
            {
                myConn.Close();
            }

            return myResult;
        }
        /// <summary>
        /// Returns the Artikel types assigned to the given Kunde, with one
        /// ZeitTypDB.ErmittleArtikel call per linked row while the reader stays open. Ids that load
        /// as null are skipped, and an empty list means no active assignment.
        /// </summary>
        public static List<Artikel> ErmittleKundenZugeordneteType(Kunde kunde)
        {
            List<Artikel> myResult = new List<Artikel>();

            SqlCommand myCommand = new SqlCommand
            {
                CommandTimeout = MyCommandTimeout
            };
            SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString);
            try
            {
                myCommand.Connection = myConn;

                myCommand.CommandText = SQL_SELECT_KUNDEN_ZUGEORDNETE_TYPE;
                myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = kunde.ID;
                myConn.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                if (myReader.HasRows == true)
                {
                    while (myReader.Read())
                    {
                        Artikel myTyp;
                        // typeId is unboxed directly to int, so this column is read as a 32-bit
                        // integer, while kundeId elsewhere in this file is read as Int64.
                        int myArtikelId = (int)myReader["typeId"];
                        myTyp = ZeitTypDB.ErmittleArtikel(myArtikelId, null);

                        if (myTyp != null)
                        {
                            myResult.Add(myTyp);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                AppLogManager.Error(e);
                // Errors from the query or from the per-row Artikel lookup are logged and rethrown
                // wrapped, and the finally below still closes the connection.
                throw new SystemException("ErmittleKundenZugeordneteType", e);
            }
            finally
            {
                myConn.Close();
            }

            return myResult;
        }
        /// <summary>
        /// Assigns every listed type to the given Kunde within one transaction, so either all rows
        /// are inserted or, on any error, none. Returns true after commit and throws otherwise; an
        /// empty list commits nothing and returns true.
        /// </summary>
        public static bool TypenKundeZuordnen(Kunde kunde, List<Artikel> typenZuordnen)
        {
            bool myResult = false;

            using (SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                myConn.Open();

                SqlCommand myCommand = new SqlCommand
                {
                    CommandTimeout = MyCommandTimeout
                };

                // Start a local transaction
                SqlTransaction myTrx = myConn.BeginTransaction("X");

                // Enlist a command in the current transaction
                myCommand.Connection = myConn;
                // Without this enlistment, SqlClient would refuse to execute the command while the
                // connection's transaction is pending.
                myCommand.Transaction = myTrx;

                try
                {
                    // Einfügen der neuen Verbindungen
                    foreach (Artikel typen in typenZuordnen)
                    {
                        myCommand.CommandText = SQL_TYPE_KUNDE_ZUORDNEN;
                        // The command is reused for each type, so earlier parameters are cleared
                        // before rebinding; leaving them would add each name twice.
                        myCommand.Parameters.Clear();
                        myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = kunde.ID;
                        myCommand.Parameters.Add("@TYPE_ID", System.Data.SqlDbType.BigInt).Value = (Int64)typen.ID;

                        // The insert's @ERSTELLT_... and @GEAENDERT_... values are left to this
                        // BaseDB helper, which has to run after Clear.
                        AddTrackingDataInsert(myCommand);

                        myCommand.ExecuteNonQuery();
                    }

                    // Committed once, after the last insert; an exception in any iteration jumps
                    // past it to the rollback.
                    myTrx.Commit();
                    myResult = true;
                }
                catch (Exception e)
                {
                    AppLogManager.Error(e);

                    try
                    {
                        AppLogManager.Error(e, "Rollback aller Typezuordnung am Kunde '" + kunde.ID.ToString() + "' ...");
                        // A failing rollback is reported only on the console; the original
                        // exception is the one rethrown below.
                        myTrx.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ex2.GetType());
                        Console.WriteLine("  Message: {0}", ex2.Message);
                    }

                    AppLogManager.Error(e);
                    throw new SystemException("TypenKundeZuordnen", e);
                }
                finally
                {
                    myConn.Close();
                }
            }
            return myResult;
        }

        /// <summary>
        /// Soft-deletes the assignment of each listed type to the given Kunde in one transaction.
        /// Types that are not, or no longer, assigned match no row and are ignored. Returns true
        /// after commit and throws after rollback on failure.
        /// </summary>
        public static bool TypeKundenNichtZuordnen(Kunde kunde, List<Artikel> typenNichtZuordnen)
        {
            bool myResult = false;

            using (SqlConnection myConn = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                myConn.Open();

                SqlCommand myCommand = new SqlCommand
                {
                    CommandTimeout = MyCommandTimeout
                };

                // Start a local transaction
                SqlTransaction myTrx = myConn.BeginTransaction("X");

                // Enlist a command in the current transaction
                myCommand.Connection = myConn;
                myCommand.Transaction = myTrx;

                // Lösch des bisherigen Verknüpfungen
                try
                {
                    foreach (Artikel typen in typenNichtZuordnen)
                    {
                        myCommand.CommandText = SQL_TYPE_KUNDE_ZUORDNUNG_ENTFERNEN;
                        myCommand.Parameters.Clear();
                        myCommand.Parameters.Add("@KD_ID", System.Data.SqlDbType.BigInt).Value = kunde.ID;
                        myCommand.Parameters.Add("@TYPE_ID", System.Data.SqlDbType.Int).Value = (Int64)typen.ID;

                        // The update's @GEAENDERT_USER_ID and @GEAENDERT_DATUM are left to this
                        // BaseDB helper, which must follow Clear.
                        AddTrackingDataUpdate(myCommand);

                        myCommand.ExecuteNonQuery();
                    }

                    // Reached only if every update in the loop ran without an exception.
                    myTrx.Commit();
                    myResult = true;
                }
                catch (Exception e)
                {
                    AppLogManager.Error(e);

                    try
                    {
                        AppLogManager.Error(e, "Rollback der Löschung aller Typzuordnungen am Kunde '" + kunde.ID.ToString() + "' ...");
                        myTrx.Rollback();
                    }
                    catch (Exception ex2)
                    {
                        Console.WriteLine("Rollback Exception Type: {0}", ex2.GetType());
                        Console.WriteLine("  Message: {0}", ex2.Message);
                    }

                    AppLogManager.Error(e);
                    throw new SystemException("FehlerDbInsertTypenzuordnung", e);
                }
                finally
                {
                    myConn.Close();
                }
            }
            return myResult;
        }
    }
}
