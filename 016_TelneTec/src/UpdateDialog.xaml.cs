using System.Windows.Controls;

namespace TelneTec
{
    /// <summary>
    /// Interaction logic for UpdateDialog.xaml
    /// </summary>
    public partial class UpdateDialog : UserControl
    {
        /// <summary>
        /// Code-behind only; behaviour lives in the bound view model.
        /// </summary>
        public UpdateDialog()
        {
            InitializeComponent();
        }
    }
}
