/*
 * A relay command that, when it is undoable and has a subscriber, raises CommandExecuted with
 * caller-built undo/redo arguments before running its action. Without a subscriber, or with
 * allowedToUndo false, the parameter is passed through unchecked.
 */
using System;
using GalaSoft.MvvmLight.Command;

namespace ScriptBuilder
{
  public class ScriptBuilderCommand : RelayCommand
  {
    public delegate void ScriptBuilderCommandExecutedHandler(ScriptBuilderCommandExecutedEventArgs e);

    private bool _allowedToUndo;

    public ScriptBuilderCommand(Action execute, Func<bool> canExecute, bool allowedToUndo = true)
: base(execute, canExecute)
    {
      _allowedToUndo = allowedToUndo;
    }

    public virtual event ScriptBuilderCommandExecutedHandler CommandExecuted;


    /// <summary>
    ///   Defines the method to be called when the command is invoked.
    /// </summary>
    /// <param name="parameter">Command arguments.</param>
    public override void Execute(Object parameter)
    {
      if (CommandExecuted != null && _allowedToUndo)
      {
        var commandArgs = parameter as ScriptBuilderCommandExecutedEventArgs;
        if (commandArgs == null)
        {
          // The throw happens before base.Execute, so the action does not run for a wrong
          // parameter.
          throw new ArgumentException("The paramter to an undo-able ScriptBuilderAction" +
                                      " must be of type ScriptBuilderCommandExecutedEventArgs");
        }
        CommandExecuted(commandArgs);
      }
      base.Execute(parameter);
    }
  }
}
