/*
 * Wraps a typed delegate, plus an optional predicate, as a WPF ICommand. The object parameter is
 * cast to T before either one is called, and change notifications come from CommandManager rather
 * than from this class.
 */
using System;
using System.Windows.Input;

namespace ElriZa.Robin.AssignToMatter.Commands
{
    public class RelayCommand<T> : ICommand
    {
        private readonly Action<T> _execute;
        private readonly Predicate<T> _canExecute;

        public RelayCommand(Action<T> execute) : this(execute, null)
        {
        }

        public RelayCommand(Action<T> execute, Predicate<T> canExecute)
        {
            if (execute == null)
                throw new ArgumentNullException("execute");

            _execute = execute;
            _canExecute = canExecute;
        }

        public bool CanExecute(object parameter)
        {
            // A null predicate means the command can always execute.
            return _canExecute == null || _canExecute((T)parameter);
        }

        public event EventHandler CanExecuteChanged
        {
            // Handlers are passed on to CommandManager.RequerySuggested, so WPF re-checks
            // CanExecute on its own input and focus changes.
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public void Execute(object parameter)
        {
            _execute((T)parameter);
        }
    }
}
