/*
 * Implements the WPF ICommand by calling stored delegates. CanExecuteChanged is tied to
 * CommandManager so that WPF re-queries CanExecute, and exceptions thrown by either delegate are
 * logged rather than propagated.
 */
using System;
using System.Windows.Input;
using EvtaTra.Utilities;

namespace DMUtilities
{
    /// <summary>
    /// A command whose sole purpose is to relay its functionality to other
    /// objects by invoking delegates. The default return value for the CanExecute
    /// method is 'true'.
    /// </summary>
    public class RelayCommand : ICommand
    {
        readonly Predicate<object> _canExecute;
        readonly Action<object> _execute;

        public RelayCommand(Action<object> execute)
            : this(execute, null) { }

        public RelayCommand(Action<object> execute, Predicate<object> canExecute)
        {
            if (execute == null)
                throw new ArgumentNullException("execute");
            _execute = execute;
            _canExecute = canExecute;
        }

        /// <summary>
        /// Adapts parameterless delegates by wrapping them in lambdas that ignore the command
        /// parameter.
        /// </summary>
        public RelayCommand(Action execute, Func<bool> canExectue = null)
            : this((o) => execute())
        {
            if (canExectue != null)
                _canExecute = (o) => canExectue();
        }

        public event EventHandler CanExecuteChanged
        {
            // Handlers are attached to CommandManager.RequerySuggested, so they fire whenever WPF
            // re-queries commands, not only when this command changes.
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        [System.Diagnostics.DebuggerStepThrough]
        public bool CanExecute(object parameter)
        {
            try
            {
                // A null predicate means the command can always execute; a predicate that throws
                // disables the command.
                return _canExecute == null || _canExecute(parameter);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to check CanExecute", e);
                return false;
            }
        }

        public void OnCanExecuteChanged()
        {
            // Asks WPF to re-query every command, not just this one.
            CommandManager.InvalidateRequerySuggested();
        }

        public virtual void Execute(object parameter)
        {
            try
            {
                _execute(parameter);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to execute command", e);
            }
        }
    }
}
