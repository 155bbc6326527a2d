/*
 * Page code-behind whose constructor just loads the markup-defined content.
 */
using System.Windows.Controls;
using System.Windows;

namespace HDA.Demos
{
    public partial class QuartzThemeDemo : Page
    {
        public QuartzThemeDemo()
        {
            InitializeComponent();
        }
    }
}
