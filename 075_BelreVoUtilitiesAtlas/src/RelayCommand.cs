using System;
using System.Windows.Input;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Utilities.Atlas
{
	public class RelayCommand : ICommand
	{
		#region Fields

		readonly Action<object> _execute;
		private readonly Predicate<object> _canExecute;

		#endregion // Fields
		#region Constructors

		public RelayCommand(Action<object> execute)
			: this(execute,null)
		{
		}

		public RelayCommand(Action<object> execute, Predicate<object> canExecute)
		{
			try
			{
				if (execute == null)
					throw new ArgumentNullException("execute");

				_execute = execute;
				_canExecute = canExecute;
			}
			catch (Exception ex)
			{
				// A null execute is logged rather than thrown, so construction always succeeds.
				Log.Error(ex);
			}
		}
		#endregion // Constructors

		#region ICommand Members

		[DebuggerStepThrough]
		public bool CanExecute(object parameter)
		{
			try
			{
				// A throwing predicate is logged and disables the command by returning false.
				return _canExecute == null ? true : _canExecute(parameter);
			}
			catch (Exception ex)
			{
				Log.Error(ex);
			}
			return false;
		}

		public event EventHandler CanExecuteChanged
		{
			// Listeners are tied to WPF's global requery signal rather than to this command.
			add { CommandManager.RequerySuggested += value; }
			remove { CommandManager.RequerySuggested -= value; }
		}

		public void Execute(object parameter)
		{
			try
			{
				_execute(parameter);
			}
			catch (Exception ex)
			{
				try
				{
					// Exceptions from the action are logged and swallowed, so they never reach the
					// caller.
					Log.Error("Error executing command " + MethodInfo(), ex);
				}
				catch
				{
					// Do no harm. In other spots we throw when there is no recourse, but
					// here clients of this module should not experience the exception.
					// Our best efforts to log the info above were attempted.
				}
			}
		}

		private string MethodInfo()
		{
			string retVal = "";
			try
			{
				if (_execute == null)
					return "";
				var mi = _execute.Method;
				if (mi != null)
				{
					retVal = mi.Name;
					retVal = retVal + " from class " + mi.DeclaringType.FullName;
				}
			}
			catch (Exception ex)
			{
				// can't tell Log what I'm doing here, because that just might blow up....
				Log.WriteToVisualStudio("Error trying to log info about a command action: " + ex.Message);
			}
			return retVal;
		}
		#endregion // ICommand Members
	}
}
