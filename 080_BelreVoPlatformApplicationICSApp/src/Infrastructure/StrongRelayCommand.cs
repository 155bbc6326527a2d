using System;
using System.Diagnostics;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Strongly-typed relay command, that does not require the MVVM Light library.
    /// </summary>
    public class StrongRelayCommand :
        ICommand
    {
        #region Fields
        /// <summary>
        /// Neither field is checked for null; a null delegate fails only when Execute or CanExecute
        /// is called.
        /// </summary>
        private readonly Action _execute;
        private readonly Func<bool> _canExecute;
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="StrongRelayCommand"/> class.
        /// </summary>
        /// <param name="execute">
        /// The execute.
        /// </param>
        /// <param name="canExecute">
        /// The can execute.
        /// </param>
        public StrongRelayCommand(Action execute, Func<bool> canExecute)
        {
            _execute = execute;
            _canExecute = canExecute;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StrongRelayCommand"/> class that can always execute.
        /// </summary>
        /// <param name="execute">
        /// The execute.
        /// </param>
        public StrongRelayCommand(Action execute)
            : this(execute, () => true)
        {
        }

        #endregion

        /// <inheritdoc />
        public void Execute(object parameter)
        {
            // Execute checks CanExecute again, so a direct call still skips the action while the
            // predicate is false.
            if (CanExecute(parameter))
            {
                _execute();
            }
        }

        /// <inheritdoc />
        public bool CanExecute(object parameter)
        {
            // The parameter is ignored; this command takes no argument.
            return _canExecute();
        }

        /// <inheritdoc />
        public event EventHandler CanExecuteChanged;

        /// <summary>
        /// Raises <see cref="CanExecuteChanged" />.
        /// </summary>
        [DebuggerStepThrough]
        public void RaiseCanExecuteChanged()
        {
            // Nothing raises this automatically; callers must invoke it when the predicate's
            // inputs change, or bound controls keep their old enabled state.
            CanExecuteChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
