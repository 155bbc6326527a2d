using EvtaTra.Utilities;
using System;

namespace DMUtilities
{
    /// <summary>
    /// Wraps a given relay command with support for validating if command can be executed before doing so.
    /// </summary>
    public class ConditionalRelayCommand : RelayCommand
    {
        /// <summary>
        /// canExecute may be null; the base type decides what that means for CanExecute.
        /// </summary>
        public ConditionalRelayCommand(Action execute, Func<bool> canExecute = null) : base(execute, canExecute)
        {
        }

        /// <summary>
        /// Overriden method that validates whether the execution can take place.
        /// </summary>
        /// <param name="parameter">Unused</param>
        public override void Execute(object parameter)
        {
            try
            {
                // The check is repeated here so a direct Execute call still honours the condition;
                // a false result is logged, not thrown.
                if (CanExecute(parameter))
                {
                    base.Execute(parameter);
                }
                else
                {
                    Logger.LogDebug("Failed to execute command; CanExecute returned false");
                }
            }
            catch (Exception ex)
            {
                /* This will also catch exceptions from the Execute method. */
                Logger.LogError("Failed to execute command", ex);
            }
        }
    }
}
