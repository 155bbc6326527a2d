/*
 * Page that opens either a Carbon or a Quartz confirmation-dialog demo window as a modal dialog
 * owned by the hosting application's native window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using BelreVo.Platform.ApplicationInterface;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for ConfirmationDialogsDemo.xaml
    /// </summary>
    public partial class ConfirmationDialogsDemo : Page
    {
        public ConfirmationDialogsDemo()
        {
            InitializeComponent();
        }

        private Window window;

        private void CarbonButtonClick(object sender, RoutedEventArgs e)
        {
            var window = new ConfirmationDialogDemo.CarbonConfirmationDialogsDemoWindow();

            // Parents the dialog to the host's native window handle rather than to a WPF Window.
            // The owner must be set before ShowDialog is called.
            new WindowInteropHelper(window).Owner = WpfComponentApplication.GetApplication(this).HostHwnd;
            window.ShowDialog();
        }

        private void QuartzButtonClick(object sender, RoutedEventArgs e)
        {
            var window = new ConfirmationDialogDemo.QuartzConfirmationDialogsDemoWindow();

            new WindowInteropHelper(window).Owner = WpfComponentApplication.GetApplication(this).HostHwnd;
            window.ShowDialog();
        }
    }
}
