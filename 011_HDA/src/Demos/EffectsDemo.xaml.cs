/*
 * Code-behind for a page whose content is defined entirely in markup; it only loads that markup.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Effects;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for EffectsDemo.xaml
    /// </summary>
    public partial class EffectsDemo : Page
    {
        public EffectsDemo()
        {
            InitializeComponent();
        }
    }
}
