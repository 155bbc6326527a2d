/*
 * Page code-behind that only builds its markup-defined content on construction.
 */
using System.Windows.Controls;

namespace HDA.Demos
{
    public partial class InstructionsDemo : Page
    {
        public InstructionsDemo()
        {
            InitializeComponent();
        }
    }
}
