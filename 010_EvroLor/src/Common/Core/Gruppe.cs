/*
 * A serializable group record with a type, a name, a comment, an active flag and a member count.
 * Setters of the observable properties raise PropertyChanged so that bound views refresh.
 */
using System;
using System.ComponentModel;
using System.Runtime.Serialization;

namespace Evrolor.Common.Core
{

    [DataContract]
    public class Gruppe : INotifyPropertyChanged
    {
        [DataMember]
        public UInt64 Id { get; set; }

        /// <summary>
        /// New groups start as Mitarbeitergruppe unless a value is set.
        /// </summary>
        private GruppenTyp typ = GruppenTyp.Mitarbeitergruppe;

        [DataMember]
        public GruppenTyp Typ
        {
            get
            {
                return typ;
            }
            set
            {
                typ = value;
                // The event fires on every set, even when the new value equals the old one.
                NotifyPropertyChanged("Typ");
            }
        }

        private string bezeichnung;

        [DataMember]
        public string Bezeichnung
        {
            get
            {
                return bezeichnung;
            }
            set
            {
                bezeichnung = value;
                NotifyPropertyChanged("Bezeichnung");
            }
        }

        private string kommentar;

        [DataMember]
        public string Kommentar
        {
            get
            {
                return kommentar;
            }
            set
            {
                kommentar = value;
                NotifyPropertyChanged("Kommentar");
            }
        }

        /// <summary>
        /// Defaults to true. It is an auto-property, so changing it raises no PropertyChanged
        /// event.
        /// </summary>
        [DataMember]
        public bool Aktiv
        {
            get;
            set;

        } = true;

        /// <summary>
        /// Anzahl has no DataMember attribute, so the data contract does not carry it.
        /// </summary>
        private int anzahl;
        public int Anzahl
        {
            get
            {
                return anzahl;
            }
            set
            {
                anzahl = value;
                NotifyPropertyChanged("Anzahl");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        private void NotifyPropertyChanged(string property)
        {
            // The null check skips raising the event when no handler is attached.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(property));
            }
        }
    }
}
