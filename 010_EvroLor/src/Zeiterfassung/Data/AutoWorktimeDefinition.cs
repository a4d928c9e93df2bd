/*
 * Holds a time of day von with a validity start gueltigVon, which defaults to the current local
 * time, and lets von be read and written as text through stringVon.
 */
using EvroLor.Utils;
using System;
using System.Globalization;

namespace Evrolor.Zeiterfassung.Data
{
    public class AutoWorktimeDefinition
    {

        public AutoWorktimeDefinition()
        {
            this.gueltigVon = DateTime.Now;
        }

        public Int64 id { get; set; }

        public TimeSpan von { get; set; }
        public String stringVon
        {
            get
            {
                // Prints only hours, minutes and seconds, so a von of one day and two hours reads
                // as 02:00:00.
                return von.ToString("hh':'mm':'ss");
            }
            
        set
        {
            TimeSpan vonRueck;
            // Accepts exact hh:mm:ss first. Otherwise the text is parsed as a number of hours in
            // the current culture, so "7.5" gives 7:30 where the dot is the decimal separator, and
            // text that does not parse gives zero.
            if (!TimeSpan.TryParseExact(value, "hh':'mm':'ss", CultureInfo.InvariantCulture, out vonRueck))
            {
                double von_stunden;

                if (!double.TryParse(value, out von_stunden))
                {
                    von_stunden = 0.0;
                }


                vonRueck = TimeSpan.FromHours(von_stunden);
            }

            von = vonRueck;
        }
        }

        private DateTime _gueltigVon = DateTime.Now;

        public DateTime gueltigVon
        {
            get { return _gueltigVon; }
            set { _gueltigVon = value; }
        }
    }
}
