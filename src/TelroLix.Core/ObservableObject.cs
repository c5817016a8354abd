using System.ComponentModel;

namespace TelroLix.Core
{
    /// <summary>
    /// Change-notification base of the database entities and the workflow model. LINQ to SQL
    /// tracks an entity through INotifyPropertyChanging (raised before a value changes) and
    /// INotifyPropertyChanged (after). HasChanges turns true on every raised change until the
    /// owner clears it.
    /// </summary>
    public class ObservableObject : INotifyPropertyChanging, INotifyPropertyChanged
    {
        public event PropertyChangingEventHandler PropertyChanging;
        public event PropertyChangedEventHandler PropertyChanged;

        public bool HasChanges { get; set; }

        protected virtual void OnPropertyChanging(string propertyName)
        {
            PropertyChanging?.Invoke(this, new PropertyChangingEventArgs(propertyName));
        }

        protected virtual void RaisePropertyChanged(string propertyName)
        {
            HasChanges = true;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
