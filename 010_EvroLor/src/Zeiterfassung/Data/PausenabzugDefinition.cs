/*
 * Tracks edits to azVon, azBis, pausenabzug and gueltigVon. Each setter stores only a value that
 * differs from the current one, sets its own isChanged_ flag and raises PropertyChanged with the
 * property name, and IsChanged reports whether any flag is set. No member of the class clears the
 * flags. Backing fields and flags are public, so writing a field directly changes the value with
 * no flag and no event.
 */
using System;
using EvroLor.Utils;
using System.ComponentModel;

namespace Evrolor.Zeiterfassung.Data
{
    public class PausenabzugDefinition : INotifyPropertyChanged
    {
        public PausenabzugDefinition()
        {
            // Assigns through the setter after the field initializer has already stored
            // DateTime.Now; if the two readings differ, isChanged_gueltigVon and IsChanged are
            // already true on a new object.
            this.gueltigVon = DateTime.Now;
        }



        public long id { get; set; }

        public bool isChanged_azVon;
        public double? _azVon;
        public double? azVon {
            get {
                return _azVon;
            }
            set {
                // Nullable comparison: a change from null to a number, or back, counts as a
                // change, and setting the same value raises nothing.
                if (_azVon != value)
                {
                    _azVon = value;
                    isChanged_azVon = true;
                    NotifyPropertyChanged("azVon");
                }
            }
        }

        public bool isChanged_azBis;
        public double? _azBis;
        public double? azBis
        {
            get
            {
                return _azBis;
            }
            set {
                if (_azBis != value)
                {
                    _azBis = value;
                    isChanged_azBis = true;
                    NotifyPropertyChanged("azBis");
                }
            }
        }

        public bool isChanged_pausenabzug;
        public double _pausenabzug;
        public double pausenabzug { get {
                return _pausenabzug;
            }
            set
            {
                if (_pausenabzug != value)
                {
                    _pausenabzug = value;
                    isChanged_pausenabzug = true;
                    NotifyPropertyChanged("pausenabzug");
                }
            }
    }

        /// <summary>
        /// Not change-tracked and not part of IsChanged.
        /// </summary>
        public double pausenabzugStufeVorher { get; set; }
        

        public bool isChanged_gueltigVon;
        public DateTime _gueltigVon = DateTime.Now;
        public DateTime gueltigVon
        {
            get { return _gueltigVon; }
            set
            {
                if (_gueltigVon != value)
                {
                    _gueltigVon = value;
                    isChanged_gueltigVon = true;
                    NotifyPropertyChanged("gueltigVon");
                }
            }
        }



        public bool IsChanged
        { get {
                return isChanged_azVon || isChanged_azBis || isChanged_pausenabzug || isChanged_gueltigVon;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises the event only when at least one handler is attached.
        /// </summary>
        private void NotifyPropertyChanged(string property)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(property));
            }
        }

    }
}
