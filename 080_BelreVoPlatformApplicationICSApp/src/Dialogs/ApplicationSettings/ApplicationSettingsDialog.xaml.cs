/*
 * Sets the given settings view model as the window's data context. The two buttons close the
 * dialog with a true or false result. Dragging the title bar moves the window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    public partial class ApplicationSettingsDialog : Window
    {
        public ApplicationSettingsDialog(ApplicationSettingsViewModel viewModel)
        {
            InitializeComponent();
            this.DataContext = viewModel;
        }

        private void OK_Button_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult on a window opened with ShowDialog closes it, and ShowDialog
            // then returns this value to the caller.
            this.DialogResult = true;
        }

        private void Close_Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }

        private void WindowTitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove needs the left mouse button held down, which is always so here because this
            // handler runs on left-button-down.
            this.DragMove();
        }
    }
}
