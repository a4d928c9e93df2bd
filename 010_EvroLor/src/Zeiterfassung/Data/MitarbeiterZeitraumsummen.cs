/*
 * Extends Mitarbeiter with period figures: eight TimeSpan sums, four double day counts, and the
 * flags NurAbteilung and AbteilungSummenzeile. An instance can be built from a User, copied from
 * another Mitarbeiter or created empty, and AddSummen then sets nine of the figures in one call.
 */
using System;
using EvroLor.Utils;


namespace Evrolor.Zeiterfassung.Data
{
    public class MitarbeiterZeitraumsummen : Mitarbeiter
    {
        public bool NurAbteilung
        {
            get; set;
        }

        public bool AbteilungSummenzeile
        {
            get; set;
        }

        public TimeSpan SollStunden
        {
            get; set;
        }

        public TimeSpan IstStunden
        {
            get; set;
        }

        public TimeSpan DiffStunden
        {
            get; set;
        }

        public TimeSpan AusbezahltStunden
        {
            get; set;
        }

        public TimeSpan GenommenStunden
        {
            get; set;
        }

        public TimeSpan AZKontoStunden
        {
            get; set;
        }

        public TimeSpan UebertragStunden
        {
            get; set;
        }

        public TimeSpan UeberstundenStand
        {
            get; set;
        }
        public double UrlaubTage
        {
            get; set;
        }
        public double KrankTage
        {
            get; set;
        }

        public double FeierTage
        {
            get; set;
        }
        public double RestUrlaubTage
        {
            get; set;
        }

        /// <summary>
        /// The base constructor takes the data from the User; all sums and day counts start at
        /// zero.
        /// </summary>
        public MitarbeiterZeitraumsummen(User user) : base(user)
        { }

        /// <summary>
        /// Copies seven members from ma and leaves every figure at zero. Abteilungen is the same
        /// list object as ma's, so a change made through one shows in the other.
        /// </summary>
        public MitarbeiterZeitraumsummen(Mitarbeiter ma)
        {
            ID = ma.ID;
            FirstName = ma.FirstName;
            SurName = ma.SurName;
            OrgUnit = ma.OrgUnit;
            PersonnelNumber = ma.PersonnelNumber;
            Einstellungen = ma.Einstellungen;
            Abteilungen = ma.Abteilungen;

        }

        /// <summary>
        /// Starts with an empty Abteilungen list so callers can add to it at once.
        /// </summary>
        public MitarbeiterZeitraumsummen()
        {
            Abteilungen = new System.Collections.Generic.List<Abteilung>();
        }

        /// <summary>
        /// Assigns rather than accumulates, so a second call replaces the values of the first.
        /// AZKontoStunden, KrankTage and RestUrlaubTage are not touched here and must be set on
        /// their own.
        /// </summary>
        public void AddSummen(TimeSpan SollStunden
            , TimeSpan IstStunden
            , TimeSpan DiffStunden
            , TimeSpan AusbezahltStunden
            , TimeSpan GenommenStunden
            , TimeSpan UebertragStunden
            , TimeSpan UeberstundenStand
            , double UrlaubTage
            , double FeierTage
            )
        {
            this.SollStunden = SollStunden;
            this.IstStunden = IstStunden;
            this.DiffStunden = DiffStunden;
            this.AusbezahltStunden = AusbezahltStunden;
            this.GenommenStunden = GenommenStunden;
            this.UebertragStunden = UebertragStunden;
            this.UeberstundenStand = UeberstundenStand;
            this.UrlaubTage = UrlaubTage;
            this.FeierTage = FeierTage;
        }
    }
}
