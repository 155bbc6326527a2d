using System.Windows.Controls;

namespace TelneTec
{
    /// <summary>
    /// Interaction logic for MsiUpdateReady.xaml
    /// </summary>
    public partial class MsiUpdateReady : UserControl
    {
        /// <summary>
        /// Code-behind only; behaviour lives in the bound view model.
        /// </summary>
        public MsiUpdateReady()
        {
            InitializeComponent();
        }
    }
}
