using System.Windows.Controls;

namespace TelneTec
{
    /// <summary>
    /// Interaction logic for OCUpdateReady.xaml
    /// </summary>
    public partial class OCUpdateReady : UserControl
    {
        /// <summary>
        /// Code-behind only; behaviour lives in the bound view model.
        /// </summary>
        public OCUpdateReady()
        {
            InitializeComponent();
        }
    }
}
