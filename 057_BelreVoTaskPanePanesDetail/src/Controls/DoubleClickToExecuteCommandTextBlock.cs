/*
 * A TextBlock that runs a bindable command when double-clicked, passing a null parameter.
 */
namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System;
  using System.Windows;
  using System.Windows.Controls;
  using System.Windows.Input;
  using BelreVo.TaskPane.Lib;

  #endregion

  public class DoubleClickToExecuteCommandTextBlock : TextBlock
  {
    #region dependency property

    /// <summary>
    /// The DependencyProperty for DoubleClickCommand.
    /// </summary>
    public static readonly DependencyProperty DoubleClickCommandProperty =
        DependencyProperty.Register(
            "DoubleClickCommand",
            typeof(ICommand),
            typeof(DoubleClickToExecuteCommandTextBlock),
            new PropertyMetadata(null));

    /// <summary>
    /// Wraps the dependency property so XAML can bind the command.
    /// </summary>
    public ICommand DoubleClickCommand
    {
      get { return (ICommand)GetValue(DoubleClickCommandProperty); }
      set { SetValue(DoubleClickCommandProperty, value); }
    }

    #endregion

    protected override void OnMouseDown(MouseButtonEventArgs e)
    {
      base.OnMouseDown(e);
      try
      {
        // ClickCount is 2 only on the second press of a double-click, so single and triple clicks
        // do nothing; CanExecute is checked with the same null parameter.
        if (e.ClickCount == 2 &&
            this.DoubleClickCommand != null &&
            this.DoubleClickCommand.CanExecute(null))
        {
          this.DoubleClickCommand.Execute(null);
        }
      }
      catch (Exception ex)
      {
        // Exceptions from the command are logged instead of escaping the mouse handler.
        TPLogger.Error(ex);
      }
    }
  }
}
