/*
 * Pairs a description fixed in the constructor with an hours value, and notifies bindings of the
 * formatted hours through INotifyPropertyChanged.
 */
using System.ComponentModel;

namespace Evrolor.Common
{
    public class OverTimeOverviewItem : INotifyPropertyChanged
    {
        private string description;
        private decimal hours;

        public string Description { get { return description; } }

        public event PropertyChangedEventHandler PropertyChanged;

        public decimal Hours
        {
            get
            {
                return hours;
            }
            set
            {
                hours = value;
                // The notification names HoursString, the formatted view of the new value.
                NotifyPropertyChanged("HoursString");
            }
        }

        /// <summary>
        /// Two decimals in the current culture, so 7.5 gives "7.50" or "7,50".
        /// </summary>
        public string HoursString { get { return hours.ToString("0.00"); } }

        public OverTimeOverviewItem(string description)
        {
            this.description = description;
        }

        private void NotifyPropertyChanged(string property)
        {
            // Skips raising when no handler is subscribed.
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(property));
        }

    }
}
