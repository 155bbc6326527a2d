/*
 * Code-behind for the error page. On load it moves the hosting window into view, and its close
 * command, always enabled by CanAlwaysExecute, closes that window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Interop;
using BelreVo.Utilities.Atlas;
using BelreVo.Interop.AtlasLogging;

namespace PelvaRio
{
    public partial class Error : UserControl
    {
        public Error()
        {
            InitializeComponent();
            Loaded += PositionWindow;
        }

        private void CloseWithFailureDialog(object sender, ExecutedRoutedEventArgs e)
        {
            Window.GetWindow(this).Close();

            // The failure message appears only when the thread is not in a modal state, that is,
            // not running under a modal dialog loop.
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
