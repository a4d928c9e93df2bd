/*
 * Pass-through reads of customers from KundenDB: all customers or only active ones, or a single
 * customer by ID.
 */
using System;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class KundenService
    {
        public static List<Kunde> GetAlleKunden(bool nurAktive)
        {
            return KundenDB.GetAlleKunden(nurAktive);
        }

        public static Kunde ErmittleKunde(UInt64 kundeId)
        {
            return KundenDB.GetKunde(kundeId);
        }
    }
}
