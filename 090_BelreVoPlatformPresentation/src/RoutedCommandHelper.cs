/*
 * Checks whether a command can execute, passing a target element only to routed commands.
 */
namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Windows;
    using System.Windows.Input;

    /// <summary>
    /// Helper methods for querying commands, routed or not.
    /// </summary>
    internal static class RoutedCommandHelper
    {
        public static bool InvokeCanExecute(ICommand command, IInputElement inputElement, object parameter)
        {
            if (command == null)
            {
                throw new ArgumentNullException("command");
            }

            // A RoutedCommand is queried against the input element, so a null element is rejected.
            // Any other ICommand ignores inputElement, which may then be null.
            if (command is RoutedCommand)
            {
                if (inputElement == null)
                {
                    throw new ArgumentNullException("inputElement");
                }

                return ((RoutedCommand)command).CanExecute(parameter, inputElement);
            }

            return command.CanExecute(parameter);
        }
    }
}
