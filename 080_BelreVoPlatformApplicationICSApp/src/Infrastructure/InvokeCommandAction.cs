using System.Windows;
using System.Windows.Input;
using System.Windows.Interactivity;

using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure {
  /// <summary>
  /// Executes a command when the underlying trigger is triggered.
  /// </summary>
  public class InvokeCommandAction :
      TriggerAction<DependencyObject> {
    #region Dependency properties
    #region CommandProperty / Command
    /// <summary>
    /// Dependency property for storing the <see cref="Command"/>;
    /// this enables animation, styling, binding, etc...
    /// </summary>
    public static readonly DependencyProperty CommandProperty =
        DependencyProperty.Register(
            nameof(Command),
            typeof(ICommand),
            typeof(InvokeCommandAction));

    /// <summary>
    /// The command to execute when the trigger is called.
    /// </summary>
    public ICommand Command
    {
      get
      {
        return (ICommand)GetValue(CommandProperty);
      }
      set
      {
        SetValue(CommandProperty, value);
      }
    }
    #endregion

    #region CommandParameterProperty / CommandParameter
    /// <summary>
    /// Dependency property for storing the <see cref="CommandParameter"/>;
    /// this enables animation, styling, binding, etc...
    /// </summary>
    public static readonly DependencyProperty CommandParameterProperty = 
        DependencyProperty.Register(
            nameof(CommandParameter), 
            typeof(object), 
            typeof(InvokeCommandAction));

    /// <summary>
    /// The parameter passed to the command; when not set, the trigger's parameter is used.
    /// </summary>
    public object CommandParameter
    {
      get
      {
        return GetValue(CommandParameterProperty);
      }
      set
      {
        SetValue(CommandParameterProperty, value);
      }
    }
    #endregion
    #endregion
    #region Construction
    /// <summary>
    /// Initializes a new instance of the <see cref="InvokeCommandAction"/> class.
    /// </summary>
    public InvokeCommandAction()
    {
    }
    #endregion

    #region Overrides of TriggerAction

    /// <summary>Invokes the action.</summary>
    /// <param name="parameter">The parameter to the action. If the action does not require a parameter, the parameter may be set to a null reference.</param>
    /// <inheritdoc />
    protected override void Invoke(object parameter) {
      // Only a CommandParameter set in markup, by binding or by style overrides the trigger's
      // parameter; the default source means it was never set.
      var declaredPropertyType = DependencyPropertyHelper.GetValueSource(this, CommandParameterProperty);
      // This test lets an explicitly set null replace the trigger's argument, which a plain null
      // check on CommandParameter could not do.
      if (declaredPropertyType.BaseValueSource != BaseValueSource.Default) {
        parameter = CommandParameter;
      }

      var command = Command;
      // A missing command or a false CanExecute means the trigger fires without effect and without
      // error.
      if (command != null && command.CanExecute(parameter)) {
        command.Execute(parameter);
      }
    }
    #endregion
  }
}
