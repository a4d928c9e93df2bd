/*
 * Plain data holder for a time type's id, description, absence and out-of-office flags, and a
 * WawiId.
 */
using System;
using Evrolor.Zeiterfassung.Data;


namespace Evrolor.Common.Core.Zeiterfassung
{
    public class ZeitTyp
    {
        public int Id { get; set; }
        public bool Abwesenheit { get; set; }
        public bool Ausserhalb { get; set; }
        public string Bezeichnung { get; set; }
        public UInt64 WawiId { get; set; }
    }
}
