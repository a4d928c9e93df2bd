using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// Base of bindable objects: raises PropertyChanged for the calling property.
    /// </summary>
    public abstract class PropertyChangedBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
