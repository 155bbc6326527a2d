/*
 * Code-behind for a theming demo page; all of its content comes from its XAML.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Presentation;

namespace HDA.Demos
{
    public partial class CarbonThemeDemo : Page
    {
        public CarbonThemeDemo()
        {
            InitializeComponent();
        }
    }
}
