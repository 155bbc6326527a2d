using System;
using GalaSoft.MvvmLight.Command;

namespace ScriptBuilder
{
  public class ScriptBuilderCommand<T> : RelayCommand<T>
  {
    public string UndoName = string.Empty;

    public delegate void ScriptBuilderCommandExecutedHandler(ScriptBuilderCommandExecutedEventArgs e);

    private bool _allowedToUndo;
    private Action<T> _undoAction;

    public ScriptBuilderCommand(Action<T> execute, Func<T, bool> canExecute, Action<T> undoExecute = null)
      : base(execute, canExecute)
    {
      // Undo is enabled only when an undo action is given.
      _allowedToUndo = undoExecute != null;
      _undoAction = undoExecute;
    }

    /// <summary>
    /// An event that fires when the command is executed using actions supplied to the
    /// ScriptBuilderCommandExecutedEventArgs. These actions should fire directly after
    /// the command method, respectively.
    /// </summary>
    public virtual event ScriptBuilderCommandExecutedHandler CommandExecuted;

    /// <summary>
    /// Defines the method to be called when the command is invoked.
    /// </summary>
    /// <param name="parameter">
    /// Command arguments.
    /// </param>
    public override void Execute(object parameter)
    {
      if (CommandExecuted != null && _allowedToUndo)
      {
        // An exact type match is required, so a subtype of T is rejected, and a null parameter
        // throws here.
        if (parameter.GetType() != typeof (T))
        {
          throw new ArgumentException("Expected a parameter type that matched the" +
                                      " type of this generic command.");
        }

        // Both actions capture this parameter, so undo and redo replay the same value.
        var undo = Curryer.Curry(_undoAction, (T)parameter);
        // Redo calls the base Execute, so replaying it does not raise CommandExecuted again or
        // record a new undo entry.
        var redo = Curryer.Curry((T i) => base.Execute(i), (T)parameter);
        var commandArgs = new ScriptBuilderCommandExecutedEventArgs
        {
          Undo = undo, Redo = redo, Action = UndoName
        };
        // Hand the undo and redo actions of this command to the undo/redo system.
        CommandExecuted(commandArgs);
      }

      // The event is raised before the command runs, so the undo entry exists even if execution
      // throws.
      base.Execute(parameter);
    }
  }
}
