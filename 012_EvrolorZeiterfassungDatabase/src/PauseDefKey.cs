/*
 * Declares an empty class with no members, fields or base type.
 */
using Evrolor.Zeiterfassung.Data;
using System.Data.SqlClient;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;

namespace Evrolor.Zeiterfassung.Database
{
    public class PauseDefKey
    {}
}
