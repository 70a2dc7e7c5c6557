using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Aufgaben.Base
{
    /// <summary>
    /// Basis für Model- und ViewModel-Klassen: INotifyPropertyChanged mit SetProperty.
    /// Has no public properties, so LiteDB stores only the derived classes' own.
    /// </summary>
    public abstract class ViewModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// Sets the field and raises PropertyChanged; returns false (and raises nothing) when the
        /// value is equal to the current one.
        /// </summary>
        protected bool SetProperty<T>(ref T field, T value, [CallerMemberName] string? propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value))
                return false;
            field = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
