/*
 * Flat view of a single time stamp, with ids, project, instant and start flag, plus correction
 * details. It can be filled by hand or copied from a TimeTableEntry.
 */
using System;

namespace Evrolor.Zeiterfassung.Data
{
    public class ZeiterfassungZeitstempel
    {
        public long Id { get; set; }
        public ulong UserId { get; set; }
        public ulong KundeId { get; set; }
        public int ProjektId { get; set; }
        public int TimeTableTypeId { get; set; }

        public TimeTableProject Projekt { get; set; }
        public DateTimeOffset TimeStamp { get; set; }
        public bool IstStart { get; set; }
        /// <summary>
        /// A stamp counts as corrected whenever KorrigiertVon is non-zero.
        /// </summary>
        public bool IstKorrigiert { get { return KorrigiertVon != 0; } }
        public ulong KorrigiertVon { get; set; }
        public DateTimeOffset KorrekturDatum { get; set; }
        public string Kommentar { get; set; }
        public string KorrekturKommentar { get; set; }

        public TimeTableActionStates? KorrekturStatus { get; set; } = null;

        public string KorrekturMitarbeiter { get; set; }
        public bool AutoWorktime { get; set; }

        public bool? IsMehrMaxArtbeitZeit { get; set; } = null;

        public ZeiterfassungZeitstempel()
        {
        }

        /// <summary>
        /// entry.Project and entry.Type are both dereferenced, so neither may be null. The
        /// correction fields keep their defaults: KorrigiertVon 0 makes IstKorrigiert false, and
        /// KorrekturStatus stays null.
        /// </summary>
        public ZeiterfassungZeitstempel(TimeTableEntry entry)
        {
            this.Id = entry.ID;
            this.UserId = (ulong)entry.UserID;
            this.KundeId = (ulong)entry.KundeID;
            this.ProjektId = entry.Project.ID;
            this.TimeTableTypeId = entry.Type.ID;
            this.Projekt = entry.Project;
            this.TimeStamp = entry.TimeStamp;
            this.IstStart = entry.IsStart;
            this.AutoWorktime = entry.AutoWorktime;
            this.Kommentar = entry.Comment;
            this.KorrigiertVon = 0;
            this.IsMehrMaxArtbeitZeit = entry.IsMehrMaxArtbeitZeit;
        }
    }
}
