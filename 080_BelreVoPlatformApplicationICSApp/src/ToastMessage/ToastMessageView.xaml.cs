using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.ToastMessage
{
    /// <summary>
    /// Interaction logic for a toast message that notifies the user.
    /// </summary>
    public partial class ToastMessageView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML; all behaviour lives in the bound view model.
        /// </summary>
        public ToastMessageView()
        {
            InitializeComponent();
        }
    }
}
