/*
 * Adapts an async delegate to a WPF ICommand. Execute casts its argument with `as T` and starts
 * ExecuteAsync without waiting; SafeVoidAsync then sends any fault to the optional exception
 * handler, or to Logger when there is none. CanExecute treats a missing predicate as enabled and
 * reports false when the predicate throws. CanExecuteChanged is forwarded to
 * CommandManager.RequerySuggested, so OnCanExecuteChanged only asks CommandManager to requery
 * every bound command.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using EvtaTra.Utilities;
using QuavoTec;

namespace DMUtilities
{
    public class AsyncRelayCommand<T> : IAsyncCommand<T>, ICommand where T : class
    {
      #region Constructors

        public AsyncRelayCommand(Func<T, Task> execute, Predicate<T> canExecute = null, Action<Exception> executeExceptionHandler = null)
        {
            _execute = execute;
            _canExecute = canExecute;
            _exceptionHandler = executeExceptionHandler;
        }

        /// <summary>
        /// Chains to the typed constructor with null for the predicate, then wraps canExecute here
        /// so the argument is ignored in both the action and the check.
        /// </summary>
        public AsyncRelayCommand(Func<Task> execute, Func<bool> canExecute = null, Action<Exception> executeExceptionHandler = null)
            : this(o=>execute(), null, executeExceptionHandler)
        {

            if(canExecute != null)
            _canExecute = o => canExecute();
        }
      #endregion

      public void OnCanExecuteChanged()
      {
          // CurrentDispatcher is the dispatcher of the calling thread, so the requery is queued at
          // Background priority on whatever thread calls this.
          System.Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() => CommandManager.InvalidateRequerySuggested()));
      }

      

      #region ICommand Members

      /// <summary>
      /// Handlers are attached to CommandManager's static event, so they fire on every requery the
      /// CommandManager raises, not only for this command.
      /// </summary>
      public event EventHandler CanExecuteChanged
      {
          add
          {
              CommandManager.RequerySuggested += value;
          }
          remove
          {
              CommandManager.RequerySuggested -= value;
          }
      }

      public bool CanExecute(T parameter)
        {
            try
            {
                return _canExecute == null || _canExecute(parameter);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to check CanExecute", e);
                return false;
            }
        }

      public virtual async Task ExecuteAsync(T parameter)
      {
            await _execute(parameter);
      }

      public bool CanExecute(object parameter)
      {
          try
          {
              // A null or non-T argument becomes null instead of throwing, and the predicate
              // receives that null.
              var searchable = parameter as T;

            return _canExecute == null || _canExecute(searchable);
              
          }
          catch (Exception e)
          {
              Logger.LogError(e);
              return false;
          }
      }

      public void Execute(object parameter)
      {
          var searchable = parameter as T;
          // Returns as soon as the task starts; faults appear later, inside SafeVoidAsync.
          ExecuteAsync(searchable).SafeVoidAsync(_exceptionHandler);
      }

      #endregion


        readonly Func<T, Task> _execute;
        readonly Predicate<T> _canExecute;
        readonly Action<Exception> _exceptionHandler;
    }

    public static class TaskUtilities
    {
        /// <summary>
        /// Being async void lets callers fire and forget, so the try/catch here is the only place
        /// the task's exception is observed.
        /// </summary>
        public static async void SafeVoidAsync(this Task task, Action<Exception> exceptionHandler=null)
        {
            try
            {
                await task;
            }
            catch (Exception e)
            {
                if (exceptionHandler != null)
                {
                    try
                    {
                        exceptionHandler(e);
                    }
                    catch (Exception ex)
                    {
                        // If the handler itself throws, both the original fault and the handler's
                        // fault are logged.
                        Logger.LogError(e);
                        Logger.LogError(ex);
                    }
                }
                else
                {
                    Logger.LogError(e);
                }
            }
        }
    }
}
