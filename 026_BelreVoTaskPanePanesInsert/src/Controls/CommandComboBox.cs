/*
 * A combo box that acts as a WPF command source: it runs its Command each time the selection
 * changes, and it keeps IsEnabled in step with the command's CanExecute. Assigning Command
 * triggers CommandChanged. That callback unsubscribes from the old command's CanExecuteChanged and
 * subscribes to the new one. Routed commands are queried and run with CommandTarget, while other
 * commands receive only CommandParameter. Exceptions raised while querying or running the command
 * are logged and not rethrown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    public class CommandComboBox : ComboBox, ICommandSource
    {
        /// <summary>
        /// The command to invoke when the selection changes.
        /// </summary>
        public ICommand Command
        {
            get { return (ICommand) GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }

        /// <summary>
        /// The command to invoke when the selection changes.
        /// </summary>
        public static readonly DependencyProperty CommandProperty =
            DependencyProperty.Register("Command", typeof (ICommand), typeof (CommandComboBox),
                                        new PropertyMetadata((ICommand) null,
                                                             CommandChanged));

        /// <summary>
        /// Standard implementation of ICommandSource.CommandTarget.
        /// </summary>
        public IInputElement CommandTarget
        {
            get { return (IInputElement) GetValue(CommandTargetProperty); }
            set { SetValue(CommandTargetProperty, value); }
        }

        /// <summary>
        /// Standard implementation of ICommandSource.CommandTarget.
        /// </summary>
        public static readonly DependencyProperty CommandTargetProperty =
            DependencyProperty.Register("CommandTarget", typeof (IInputElement), typeof (CommandComboBox),
                                        new PropertyMetadata());


        /// <summary>
        /// Standard implementation of ICommandSource.CommandParameter.
        /// </summary>
        public Object CommandParameter
        {
            get { return GetValue(CommandParameterProperty); }
            set { SetValue(CommandParameterProperty, value); }
        }

        /// <summary>
        /// Standard implementation of ICommandSource.CommandParameter.
        /// </summary>
        public static readonly DependencyProperty CommandParameterProperty =
            DependencyProperty.Register("CommandParameter", typeof (object), typeof (CommandComboBox),
                                        new PropertyMetadata());

        /// <summary>
        /// Fires whenever the command is changed, so the event handler can be attached/dettached.
        /// </summary>
        private static void CommandChanged(DependencyObject d,
                                           DependencyPropertyChangedEventArgs e)
        {
            ((CommandComboBox) d).HookUpCommand((ICommand) e.OldValue, (ICommand) e.NewValue);
        }


        /// Attaches/Dettaches the command event handler.
        private void HookUpCommand(ICommand oldCommand, ICommand newCommand)
        {
            if (oldCommand != null)
            {
                RemoveCommand(oldCommand, newCommand);
            }
            // This runs even when the new command is null, so clearing Command only unhooks the
            // old one and records the delegate.
            AddCommand(oldCommand, newCommand);
        }

        /// <summary>
        /// Removes the command event handler.
        /// </summary>
        private void RemoveCommand(ICommand oldCommand, ICommand newCommand)
        {
	        // A fresh delegate for the same method on the same instance compares equal to the one
	        // added in AddCommand, so this removal detaches it.
	        var handler = new EventHandler(CanExecuteChanged);
            oldCommand.CanExecuteChanged -= handler;
        }

        /// <summary>
        /// Holds the subscribed delegate in a field so the control keeps a reference to it.
        /// Commands that forward CanExecuteChanged to CommandManager.RequerySuggested hold their
        /// handlers only weakly.
        /// </summary>
        private EventHandler _canExecuteChangedHandler;

        /// <summary>
        /// Adds the command event handler.
        /// </summary>
        private void AddCommand(ICommand oldCommand, ICommand newCommand)
        {
            _canExecuteChangedHandler = CanExecuteChanged;
            if (newCommand != null)
            {
                newCommand.CanExecuteChanged += _canExecuteChangedHandler;
            }
        }

        /// <summary>
        /// Called only when the command raises CanExecuteChanged. IsEnabled follows the command's
        /// current answer, and a null Command leaves IsEnabled unchanged.
        /// </summary>
        private void CanExecuteChanged(object sender, EventArgs e)
        {
            try
            {
                if (Command != null)
                {
                    // A RoutedCommand needs the target to find a CommandBinding. With a null
                    // target it falls back to the element that has keyboard focus.
                    if (Command is RoutedCommand command)
                    {
                        if (command.CanExecute(CommandParameter, CommandTarget))
                        {
                            IsEnabled = true;
                        }
                        else
                        {
                            IsEnabled = false;
                        }
                    }
                    else
                    {
                        if (Command.CanExecute(CommandParameter))
                        {
                            IsEnabled = true;
                        }
                        else
                        {
                            IsEnabled = false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            // Calling the base first raises the SelectionChanged event before the command runs.
            // Each selection change runs the command, including changes made in code, such as
            // edits to Items.
            base.OnSelectionChanged(e);
            
            try
            {
                Execute();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Protected so derived controls can run the command without a selection change, for
        /// example when the same item is chosen again.
        /// </summary>
        protected void Execute()
        {
            if (Command != null)
            {
                if (Command is RoutedCommand command)
                {
                    command.Execute(CommandParameter, CommandTarget);
                }
                else
                {
                    Command.Execute(CommandParameter);
                }
            }
        }
    }
}
