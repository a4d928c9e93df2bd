/*
 * Search criteria for time profiles: a text, a NurInBezeichnung flag, a VonDauer to BisDauer
 * range, and a status.
 */
using System;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung;

namespace Evrolor.Common.Core
{
    public class ZeitprofilSuchkriterien
    {
        public String Text { get; set; }
        public Boolean NurInBezeichnung { get; set; }
        public int VonDauer { get; set; }
        public int BisDauer { get; set; }
        public ZeitprofilStatus Status { get; set; }
    }
}
