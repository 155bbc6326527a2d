/*
 * User control for proxy username and password input. On load it keeps the host window on screen
 * and focuses the first empty field. A routed command handler closes the host window and reports a
 * failed login.
 */
using System.Net;

using System.Windows;
using System.Windows.Controls;

using System.Windows.Input;
using System.Windows.Interop;
using BelreVo.Utilities.Atlas;
using PelvaRio.Helpers;

namespace PelvaRio
{
    public partial class WebProxy : UserControl
    {
        public WebProxy()
        {
            InitializeComponent();
            Loaded += PositionWindow;
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Forces the username text into its binding source now, instead of waiting for the
            // TextBox's usual update on lost focus.
            Text_ProxyUsername.GetBindingExpression(TextBox.TextProperty).UpdateSource();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(Text_ProxyUsername.Text))
            {
                Text_ProxyUsername.Focus();
            }
            else if (ProxyPasswordBox.SecurePassword == null || ProxyPasswordBox.SecurePassword.Length == 0)
            {
                ProxyPasswordBox.Focus();
            }
        }

        private void CloseWithFailureDialog(object sender, ExecutedRoutedEventArgs e)
        {
            Window.GetWindow(this).Close();

            // The error box appears only when the thread is not already inside a modal loop.
            if (!ComponentDispatcher.IsThreadModal)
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
            WindowUtils.EnsureVisible(Window.GetWindow(this));
        }
    }
}
