using System.Windows;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs
{
    /// <summary>
    /// An information box with a "don't show again" choice; the caller stores ShouldSuppress.
    /// </summary>
    public partial class SuppressibleMessageBox : Window
    {
        public SuppressibleMessageBox()
        {
            InitializeComponent();
        }

        public string Message { get; set; }

        public bool ShouldSuppress { get; set; }

        private void OnOk(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
