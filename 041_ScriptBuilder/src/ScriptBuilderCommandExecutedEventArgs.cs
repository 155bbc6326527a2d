/*
 * Carries a command's undo and redo actions and its action name.
 */
using System;

namespace ScriptBuilder
{
  public class ScriptBuilderCommandExecutedEventArgs : EventArgs
  {
    public Action Undo { get; set; }
    public Action Redo { get; set; }
    public string Action;
  }
}
