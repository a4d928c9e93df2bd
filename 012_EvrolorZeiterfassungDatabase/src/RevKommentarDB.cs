/*
 * Declares an empty BaseDB subclass. In this file, unqualified SystemException means
 * System.SystemException, not the project's exception type.
 */
using System;
using System.Data.SqlClient;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using SystemException = System.SystemException;

namespace Evrolor.Zeiterfassung.Database
{
    public class RevKommentarDB : BaseDB
    {
    }
}
