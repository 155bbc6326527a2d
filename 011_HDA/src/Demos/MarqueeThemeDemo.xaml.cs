/*
 * Code-behind with no logic beyond loading the page's markup.
 */
using System.Windows.Controls;

namespace HDA.Demos
{
    public partial class MarqueeThemeDemo : Page
    {
        public MarqueeThemeDemo()
        {
            InitializeComponent();
        }
    }
}
