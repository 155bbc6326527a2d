using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// Interaction logic for ChartOptionsDialog.xaml
    /// </summary>
    public partial class ChartOptionsDialog
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="viewModel">View model of the chart option dialog.</param>
        public ChartOptionsDialog(ChartOptionsDialogViewModel viewModel)
        {
            InitializeComponent();
            // The dialog binds Tabs and SelectedTab straight from this view model.
            DataContext = viewModel;
        }

        /// <summary>
        /// Ok button click handler
        /// </summary>
        /// <param name="sender">The Source object of the OK_Button_Click.</param>
        /// <param name="e">The Argument object of the OK_Button_Click.</param>
        private void OK_Button_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes the dialog. Whether edits are committed or cancelled is
            // left to the caller, based on the result.
            DialogResult = true;
        }

        /// <summary>
        /// Cancel button click handler
        /// </summary>
        /// <param name="sender">The Source object of the Close_Button_Click.</param>
        /// <param name="e">The Argument object of the Close_Button_Click.</param>
        private void Close_Button_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        /// <summary>
        /// Call the mouse button move method when the action triggers.
        /// </summary>
        /// <param name="sender">The Source object of the WindowTitleBar_MouseLeftButtonDown.</param>
        /// <param name="e">The Argument object of the WindowTitleBar_MouseLeftButtonDown.</param>
        private void WindowTitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The window has no system title bar, so dragging is done by hand from the custom
            // title bar.
            DragMove();
        }
    }
}
