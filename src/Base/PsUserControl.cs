/*
 * Lets a UserControl serve as its own binding source: derived controls route their property
 * setters through SetProperty, which raises PropertyChanged only when the value really changes.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;

namespace Aufgaben.Base
{
    /// <summary>
    /// Basis für UserControls, die sich selbst binden: UserControl mit den Membern von ViewModelBase.
    /// </summary>
    public class PsUserControl : UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        protected bool SetProperty<T>(ref T field, T value, [CallerMemberName] string? propertyName = null)
        {
            // Uses the type's default equality, so a string with the same contents counts as
            // equal, returns false and raises no event.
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
