/*
 * One row of an attendance/absence report, flagged as a month, month-total or employee row.
 * ToXmlNode writes its parallel Names, Types and Values arrays out as XML column elements.
 */
using System;
using System.Linq;
using System.Text;

namespace Evrolor.Common.Core.Zeiterfassung
{
    public class BerichtAnwesenheitAbwesenheitData
    {
        public bool IsMonat { get; set; }
        public bool IsMonatSumme { get; set; }
        public bool IsMitarbeiter { get; set; }
        public DateTime Monat { get; set; }
        public string Mitarbeiter { get; set; }
        /// <summary>
        /// The three arrays start empty, not null, so ToXmlNode on a fresh instance gives
        /// &lt;row&gt;&lt;columns&gt;&lt;/columns&gt;&lt;/row&gt;.
        /// </summary>
        public string[] Names { get; set; } = new string[] { };
        public string[] Types { get; set; } = new string[] { };
        public object[] Values { get; set; } = new object[] { };

        /// <summary>
        /// Types and Values must hold at least Names.Length items, or indexing throws
        /// IndexOutOfRangeException. Each value becomes text through ToString under the current
        /// culture, so 8.5 may appear as 8,5; name, type and value each pass through
        /// XmlUtil.XMLEncode.
        /// </summary>
        public string ToXmlNode()
        {
            StringBuilder xml = new StringBuilder();
            xml.Append("<row>");
            xml.Append("<columns>");
            // Writes every column; an empty Names array yields no
            // columns. Values[c] must be non-null, as ToString is called on it.
            for (int c = 0; c < Names.Length; c++)
            {
                xml.Append("<column>");
                    xml.Append("<name>");
                    xml.Append(XmlUtil.XMLEncode(Names[c]));
                    xml.Append("</name>");

                    xml.Append("<type>");
                    xml.Append(XmlUtil.XMLEncode(Types[c]));
                    xml.Append("</type>");

                    xml.Append("<value>");
                    xml.Append(XmlUtil.XMLEncode(Values[c].ToString()));
                    xml.Append("</value>");
                xml.Append("</column>");
            }
            xml.Append("</columns>");
            xml.Append("</row>");
            return xml.ToString();
        }
    }
}
