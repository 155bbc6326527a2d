using System.Windows.Controls;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for NumericInputBoxDemo.xaml
    /// </summary>
    public partial class NumericInputBoxDemo : Page
    {
        /// <summary>
        /// Page content comes entirely from its XAML.
        /// </summary>
        public NumericInputBoxDemo()
        {
            InitializeComponent();
        }
    }
}
