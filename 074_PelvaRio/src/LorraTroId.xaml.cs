/*
 * Code-behind for the user ID entry page. It controls when the ID text box writes to its binding
 * and when its validation error is cleared, keeps the hosting window on screen, and on the close
 * command closes that window with a failure message.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Interop;
using BelreVo.Utilities.Atlas;

namespace PelvaRio
{
  public partial class LorraTroId : UserControl
  {
    public LorraTroId()
    {
      InitializeComponent();
      Loaded += PositionWindow;
    }

    private void IDGotFocus(object sender, RoutedEventArgs e)
    {
      // Clearing the error on focus lets the user retype without the old validation mark.
      Validation.ClearInvalid(Text_UserID.GetBindingExpression(TextBox.TextProperty));
    }

    private void RentaVo_LostFocus(object sender, RoutedEventArgs e)
    {
      Text_UserID.GetBindingExpression(TextBox.TextProperty).UpdateSource();
    }

    private void Button_Click(object sender, RoutedEventArgs e)
    {
      // Push the text first so the bound value is current before focus leaves the box.
      Text_UserID.GetBindingExpression(TextBox.TextProperty).UpdateSource();
      Keyboard.ClearFocus();
    }

    private void CloseWithFailureDialog(object sender, ExecutedRoutedEventArgs e)
    {
      Window.GetWindow(this).Close();

      if (!System.Windows.Interop.ComponentDispatcher.IsThreadModal)
      {
        CustomDialog.ShowError("Login failed. Please try again or contact Contoso Support.");
      }
    }

    private void CanAlwaysExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = true;
    }
    private void PositionWindow(object sender, RoutedEventArgs eventArgs)
    {
      PelvaRio.Helpers.WindowUtils.EnsureVisible(Window.GetWindow(this));
    }
  }
}
