using System;
using System.Diagnostics;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Strongly-typed relay command, that does not require the MVVM Light library.
    /// </summary>
    /// <typeparam name="T">The relay command type.</typeparam>
    public class StrongRelayCommand<T> :
        ICommand
    {
        #region Fields
        private readonly Action<T> _execute;
        private readonly Func<T, bool> _canExecute;
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="StrongRelayCommand{T}"/> class.
        /// </summary>
        /// <param name="execute">
        /// The execute.
        /// </param>
        /// <param name="canExecute">
        /// The can execute.
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// Invalid <paramref name="execute"/>.
        /// </exception>
        public StrongRelayCommand(Action<T> execute, Func<T, bool> canExecute)
        {
            // Only execute is required; a null canExecute means the command can always run.
            if (execute == null)
            {
                throw new ArgumentNullException(nameof(execute));
            }

            _execute = execute;
            _canExecute = canExecute;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StrongRelayCommand{T}"/> class that can always execute.
        /// </summary>
        /// <param name="execute">
        /// The execute.
        /// </param>
        public StrongRelayCommand(Action<T> execute)
            : this(execute, t => true)
        {
        }

        #endregion

        /// <inheritdoc />
        public void Execute(object parameter)
        {
            if (CanExecute(parameter))
            {
                // The cast is checked in CanExecute only when _canExecute is set; when it is null,
                // a parameter of another type throws InvalidCastException here, and a null
                // parameter for a value-type T throws NullReferenceException.
                _execute((T) parameter);
            }
        }

        /// <inheritdoc />
        public bool CanExecute(object parameter)
        {
            // Without a predicate every parameter is accepted, including one of the wrong type.
            if (_canExecute == null)
            {
                return true;
            }

            // A null parameter is passed to the predicate only when T can hold null; for a
            // value-type T the result is false.
            return (parameter is T || (parameter == null && default(T) == null)) && _canExecute((T) parameter);
        }

        /// <inheritdoc />
        public event EventHandler CanExecuteChanged;

        /// <summary>
        /// Raises <see cref="CanExecuteChanged" />.
        /// </summary>
        [DebuggerStepThrough]
        public void RaiseCanExecuteChanged()
        {
            // Must be called by the owner whenever the predicate's result may change.
            CanExecuteChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
