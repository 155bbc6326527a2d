/*
 * Code-behind for a page whose close command shuts the hosting window and, unless the thread is in
 * a modal state, shows a login-failed message. On load it keeps the window on screen.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Interop;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Utilities.Atlas;

namespace PelvaRio
{
  public partial class DeviceLimit : UserControl
  {
    public DeviceLimit()
    {
      InitializeComponent();
      Loaded += PositionWindow;
    }

    private void CloseWithFailureDialog(object sender, ExecutedRoutedEventArgs e)
    {
      Window.GetWindow(this).Close();

      if (!System.Windows.Interop.ComponentDispatcher.IsThreadModal)
      {
        CustomDialog.ShowError("Login failed. Please try again or contact Contoso Support.");
      }
    }

    /// <summary>
    /// Keeps the close command enabled at all times.
    /// </summary>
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
