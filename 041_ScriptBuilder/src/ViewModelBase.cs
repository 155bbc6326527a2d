using System.ComponentModel;

namespace ScriptBuilder
{
  /// <summary>
  ///   Base ViewModel class that defines the events an executed command propogates. ApplicationViewModel overrides and designates it's own delegate.
  /// </summary>
  public class ViewModelBase : INotifyPropertyChanged
  {
    public delegate void ViewModelCommandExecutedHandler(ScriptBuilderCommandExecutedEventArgs e);
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// Raises nothing when no listener is attached.
    /// </summary>
    protected virtual void OnPropertyChanged(string propertyName)
    {
      if (PropertyChanged != null)
      {
        PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
      }
    }

    /// <summary>
    /// Virtual so a derived view model can replace the event's add and remove behaviour.
    /// </summary>
    public virtual event ViewModelCommandExecutedHandler CommandExecuted;
    public void OnCommandExecuted(ScriptBuilderCommandExecutedEventArgs e)
    {
      if (CommandExecuted != null)
      {
        CommandExecuted(e);
      }
    }
  }
}
