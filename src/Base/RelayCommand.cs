/*
 * Wraps delegates as WPF commands, without and with a typed parameter; both count a missing
 * can-execute check as enabled and leave re-evaluating CanExecute to WPF's CommandManager.
 */
using System.Windows.Input;

namespace Aufgaben.Base
{
    /// <summary>
    /// ICommand über Delegaten; CanExecuteChanged läuft über CommandManager.RequerySuggested.
    /// </summary>
    public class RelayCommand : ICommand
    {
        private readonly Action _execute;
        private readonly Func<bool>? _canExecute;

        public RelayCommand(Action execute, Func<bool>? canExecute = null)
        {
            _execute = execute ?? throw new ArgumentNullException(nameof(execute));
            _canExecute = canExecute;
        }

        public event EventHandler? CanExecuteChanged
        {
            // Handlers go to the static RequerySuggested event, so WPF asks CanExecute again on
            // its own triggers such as focus or input changes; nothing in this class raises it.
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// Without a canExecute delegate the command is always enabled.
        /// </summary>
        public bool CanExecute(object? parameter) => _canExecute?.Invoke() ?? true;

        public void Execute(object? parameter) => _execute();
    }

    /// <summary>
    /// ICommand mit Parameter; ein null- oder fremder Parameter kommt als default(T) an.
    /// </summary>
    public class RelayCommand<T> : ICommand
    {
        private readonly Action<T> _execute;
        private readonly Func<T, bool>? _canExecute;

        public RelayCommand(Action<T> execute, Func<T, bool>? canExecute = null)
        {
            _execute = execute ?? throw new ArgumentNullException(nameof(execute));
            _canExecute = canExecute;
        }

        public event EventHandler? CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// No conversion is tried: for T = int a string parameter "5" arrives as 0, not 5.
        /// </summary>
        private static T Cast(object? parameter) => parameter is T value ? value : default!;

        public bool CanExecute(object? parameter) => _canExecute?.Invoke(Cast(parameter)) ?? true;

        public void Execute(object? parameter) => _execute(Cast(parameter));
    }
}
