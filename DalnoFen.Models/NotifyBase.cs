/*
 * Gives models a shared PropertyChanged event. SetProperty stores a new value and raises the event
 * only when that value differs from the old one.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace DalnoFen.Models
{
    public abstract class NotifyBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// With no subscribers this does nothing, and the name is passed through unchecked.
        /// </summary>
        public void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        protected bool SetProperty<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            // Uses the default equality comparer, so setting "a" twice raises the event only once.
            // A false result tells the caller that nothing changed.
            if (EqualityComparer<T>.Default.Equals(field, value)) return false;
            field = value;
            // The field is written before the event is raised, so handlers that read the property
            // see the new value.
            OnPropertyChanged(propertyName);
            return true;
        }
    }
}
