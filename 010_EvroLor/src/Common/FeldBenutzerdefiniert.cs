/*
 * Copies a custom field definition and stores its value according to UDFClass. For a NUMERIC field
 * the input string is parsed into NumValue. Every other class keeps the raw string in TxtValue.
 * Value turns the stored value back into a string.
 */
using EvroLor.AbsenceManagement;
using System;
using System.Globalization;

namespace Evrolor.Common
{
    /// <summary>
    /// Klasse für benutzerdefinierte Felder mit ihrem Wert.
    /// </summary>
    public class FeldBenutzerdefiniert : CustomField
    {
        public string TxtValue { get; set; }
        public decimal NumValue { get; set; }

        public string Value
        {
            get
            {
                string strValue = "";
                // For any UDFClass other than the three listed cases, Value returns an empty
                // string.
                switch (UDFClass)
                {
                    case "NUMERIC":
                        // ToString without a format provider uses the current culture, so the
                        // decimal separator can differ from the "." used when parsing.
                        strValue = NumValue.ToString();
                        break;
                    case "LISTVALUE":
                        strValue = TxtValue;
                        break;

                    case "TEXT":
                        strValue = TxtValue;
                        break;
                }
                return strValue;
            }
        }

        public FeldBenutzerdefiniert(CustomField field, string value)
        {
            CalendarEntryTypeID = field.CalendarEntryTypeID;
            Description = field.Description;
            ID = field.ID;
            IsMandatory = field.IsMandatory;
            ListOfValues = field.ListOfValues;
            Name = field.Name;
            UDFClass = field.UDFClass;
            Position = field.Position;
            if (UDFClass == "NUMERIC")
            {
                TxtValue = "";
                CultureInfo provider = new CultureInfo("en-US");

                decimal val;
                try
                {
                    // Commas become dots and the result is parsed as en-US, so "12,5" gives 12.5.
                    // An input such as "1,234.5" becomes "1.234.5", fails to parse and falls back
                    // to zero. A null value throws inside the try block and also yields zero.
                    val = Convert.ToDecimal(value.Replace(",", "."), provider);
                }
                catch
                {
                    val = Decimal.Zero;
                }
                NumValue = val;
            }
            else
            {
                TxtValue = value;
                NumValue = Decimal.Zero;
            }
        }
    }
}
