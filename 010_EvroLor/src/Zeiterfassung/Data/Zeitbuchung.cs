using System;

namespace Evrolor.Zeiterfassung.Data
{
    public class Zeitbuchung
    {
        public ulong id { get; set; }
        public DateTimeOffset von { get; set; }
        public ulong vonId { get; set; }
        public DateTimeOffset bis { get; set; }
        public ulong bisId { get; set; }
        public ZeitTyp zeittyp { get; set; }
        public int zeittypId { get; set; }
        public int projektId { get; set; }
        public string projekt { get; set; }
        public ulong kundeId { get; set; }
        public ulong mitarbeiterId { get; set; }
        public string mitarbeiter { get; set; }
        public string kommentar { get; set; }
        public ulong wawiIdArtikel { get; set; }
        public ulong wawiIdKunde { get; set; }

        public bool abgerechnet { get; set; }
        public bool exportiert { get; set; }
        public bool geloescht { get; set; }
        public bool AutoWorktime { get; set; }

        /// <summary>
        /// kennzeichnet, ob es sich um eine Korrekturbuchung handelt
        /// </summary>
        public bool korrekturbuchung { get; set; }

        /// <summary>
        /// Kommentar zur Korrekturbuchung
        /// </summary>
        public string kommentarKorrekturbuchung { get; set; }

        /// <summary>
        /// Kennzeichnet ob es sich um ein Wochenende handelt
        /// </summary>
        public bool wochenende { get; set; }

        /// <summary>
        /// Kennzeichnet ob es sich um ein Feiertag handelt
        /// </summary>
        public bool feiertag { get; set; }



        public User ersteller { get; set; }
        public DateTime erstellung { get; set; }
        public User aenderer { get; set; }
        public DateTime aenderung { get; set; }


        private TimeSpan _dauer;
        /// <summary>
        /// Recomputed on every read as bis minus von, e.g. 08:00 to 12:30 gives 4:30. It is
        /// negative if bis lies before von. DateTimeOffset subtraction compares instants, so
        /// different offsets are accounted for.
        /// </summary>
        public TimeSpan dauer
        {
            get
            {
                _dauer = bis.Subtract(von);

                return _dauer;
            }
        }

        /// <summary>
        /// gibt zurück ob es sich um eine Pause handelt, die nach dem Referenztag beginnt
        /// </summary>
        public bool IsPauseInNextDay(DateTime referenzTagAnfang)
        {
            // zeittyp must be set here. Only manual pauses count, so automatic pauses never return
            // true.
            if (this.zeittyp.Id == TimeTableType.PAUSE_TYPE_VALUE)
            {
                // Compares calendar dates, with von read in its own offset; a pause starting at
                // 00:10 on the day after the reference day gives true.
                if (this.von.Date > referenzTagAnfang.Date)
                {
                    return true;
                }
            }

            return false;
        }

        public bool IsPause
        {
            get
            {
                // Covers both manual and automatic pauses, unlike TimeTableType.IsPause.
                return (this.zeittyp.Id == TimeTableType.PAUSE_TYPE_VALUE) || 
                    (this.zeittyp.Id == TimeTableType.AUTOPAUSE_VALUE);
            }
        }

    }
}
