using System.Windows.Controls;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for DropDownButtonDemo.xaml
    /// </summary>
    public partial class DropDownButtonDemo : Page
    {

        /// <summary>
        /// Buttons are configured entirely in XAML.
        /// </summary>
        public DropDownButtonDemo()
        {
            this.InitializeComponent();
        }
    }
}
