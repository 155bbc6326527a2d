/*
 * Code-behind that only initializes the page's markup; it has no handlers.
 */
using System.Windows.Controls;

namespace HDA.Demos
{
    public partial class SplitButtonDemo : Page
    {
        public SplitButtonDemo()
        {
            InitializeComponent();
        }
    }
}
