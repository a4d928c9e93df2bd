/*
 * Shared base for overtime entries: it holds ids, employee, hours, day, approval data and a
 * temporary balance. IsFreizeitausgleich and IsZahlung are derived from Type, which each subclass
 * passes to the constructor.
 */
using System;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Data;
using System.Windows;
using Evrolor.Common.Core.Zeiterfassung.Interfaces;
using Evrolor.Common.Core.Zeiterfassung;

namespace Evrolor.Common.Core.Zeiterfassung
{
    public  abstract class AbstractZahlungAbfeiern : IZahlungAbfeiern
    {
        public UInt64 Id { get; set; }
        public UInt64 CalEntryId { get; set; }
        public UberstundenEintragArt Type { get; set; }
        /// <summary>
        /// Backing field for MitarbeiterFullName; it reads "init" until a name is assigned.
        /// </summary>
        private string mitarbeiter = "init";


        /// <summary>
        /// Type keeps a public setter, so the kind chosen here can still be changed later, and the
        /// two derived flags follow it.
        /// </summary>
        public AbstractZahlungAbfeiern(UberstundenEintragArt Type)
        {
            this.Type = Type;
        }

        public string Genehmiger
        {
            get;
            set;
        }
        public DateTime GenehmigtAm
        {
            get;
            set;
        }
        public string GenehmigungKommentar
        {
            get;
            set;
        }
        public bool Genehmigt
        {
            get;
            set;
        }
        public bool IsFreizeitausgleich
        {
            get
            {
                return Type == UberstundenEintragArt.Abfeiern;
            }
        }
        /// <summary>
        /// For a Type that is neither Abfeiern nor Auszahlen, both this and IsFreizeitausgleich are
        /// false.
        /// </summary>
        public bool IsZahlung
        {
            get
            {
                return Type == UberstundenEintragArt.Auszahlen;
            }
        }


        public string MitarbeiterFullName
        {
            get
            {
                return this.mitarbeiter;
            }
            set
            {
                this.mitarbeiter = value;
            }
        }
        public TimeSpan Stunden
        {
            get;
            set;
        }
        public DateTime Tag
        {
            get;
            set;
        }


        public bool MonatAbgeschlossen { get; set; }

        /// <summary>
        /// Stored separately from MitarbeiterFullName; setting one does not update the other.
        /// </summary>
        public Mitarbeiter Mitarbeiter { get; set; }
        public EventTimeTypes ZeitTyp { get; set; }

        public TimeSpan TempKontostand { get; set; }  
    }
}
