/*
 * Shows an error dialog with the given user message, placed over an optional parent window; its
 * button closes it and clicked hyperlinks open outside the app.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Navigation;

namespace BelreVo.Utilities.Office.ErrorDialogue
{
    public partial class PitchFlairErrorDialogWindow
    {
        private readonly Window _parentWindow;
        public PitchFlairErrorDialogWindow(Window parentWindow, string userMessage)
        {
            InitializeComponent();

            _parentWindow = parentWindow;
            UserMessageTextBlock.Text = userMessage;

            CenterWindowOnParent();
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // UseShellExecute makes the operating system open the URI with its registered handler,
            // such as the default browser; setting Handled stops further navigation handling of
            // the event.
            Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
            e.Handled = true;
        }

        private void CenterWindowOnParent()
        {
            if (_parentWindow != null)
            {
                // Setting Owner first is what gives CenterOwner a window to centre on; with a null
                // parent neither property is set here.
                Owner = _parentWindow;
                WindowStartupLocation = WindowStartupLocation.CenterOwner;
            }
        }
    }
}
