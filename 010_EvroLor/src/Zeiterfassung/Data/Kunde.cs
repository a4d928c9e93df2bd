/*
 * Serializable data-contract record of ID, WawiID, Bezeichnung and Aktiv; ToString shows only ID
 * and Bezeichnung, as in "ID:5 Bezeichnung:X".
 */
using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data
{
    [Serializable]
    [DataContract]
    public class Kunde
    {
        [DataMember]
        public Int64 ID { get; set; }

        [DataMember]
        public Int64 WawiID { get; set; }

        [DataMember]
        public String Bezeichnung { get; set; }

        [DataMember]
        public Boolean Aktiv { get; set; }

        public override string ToString()
        {
            return String.Format("ID:{0} Bezeichnung:{1}", ID, Bezeichnung);
        }

    }
}
