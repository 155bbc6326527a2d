/*
 * Code-behind for a demo page whose button toggles a popup open and closed.
 */
using System.Windows;
using System.Windows.Controls;

namespace HDA.Demos
{
    public partial class InfoBoxDemo : Page
    {
        public InfoBoxDemo()
        {
            InitializeComponent();
        }

        private void btn1_Click(object sender, RoutedEventArgs e)
        {
            popup1.IsOpen = !popup1.IsOpen;
        }
    }
}
