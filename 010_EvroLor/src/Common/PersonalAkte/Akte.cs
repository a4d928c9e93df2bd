/*
 * Holds an id, a name and a byte payload, and keeps the bytes only when the passed guid matches
 * what GetGuid gives for the same id, name and data. MyPropertys pairs every known Property with
 * this object's value for it.
 */
using System.Collections.Generic;

namespace Evrolor.Common.PersonalAkte
{
    public class Akte
    {
        private int datenId;
        private byte[] daten;
        private string name = "";
        List<KeyValuePair<int, object>> propertys = new List<KeyValuePair<int, object>>();

        public Akte(int datenId, string name, byte[] daten, string sqlGuid)
        {
            this.datenId = datenId;
            this.name = name;
            // On a mismatch Daten stays null, while DatenId and Name are still set.
            if (sqlGuid == GetGuid(datenId, name, daten)) this.daten = daten;
        }

        public Akte(byte[] daten)
        {
            this.daten = daten;
        }

        public int DatenId { get { return datenId; } }

        public string Name { get { return name; } }

        public List<Property> MyPropertys
        {
            get
            {
                List<Property> result = new List<Property>();

                foreach (Property property in Property.AllPropertys)
                {
                    // List.Find returns a default pair when no key matches, so a property without
                    // an entry gets a null value.
                    result.Add(new Property(property.PropertyId, propertys.Find(p => p.Key == property.PropertyId).Value));
                }

                return result;
            }
        }

        public byte[] Daten { get { return daten; } }

        public string GetGuid(int datenId, string name, byte[] daten)
        {
            return "";
        }
    }
}
