/*
 * Modal window that shows two date widgets, one bound to a start context and one to an end
 * context. It reports OK or Cancel through DialogResult.
 */
namespace BelreVo.Platform.Application.ICS.Application.Controls.DateControls
{
    using System.Windows;

    /// <summary>
    /// Interaction logic for DateWidgetDialog.xaml
    /// </summary>
    public partial class DateWidgetDialog : Window
    {
        /// <summary>
        /// The contexts are set after InitializeComponent because the named widgets do not exist
        /// before it runs.
        /// </summary>
        public DateWidgetDialog(object startContext, object endContext)
        {
            this.InitializeComponent();

            this.startDateWidget.DataContext = startContext;
            this.endDateWidget.DataContext = endContext;
        }

        private void okButton_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes a window opened with ShowDialog, and ShowDialog then
            // returns this value.
            this.DialogResult = true;
        }

        private void cancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }
    }
}
