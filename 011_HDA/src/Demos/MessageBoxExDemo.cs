/*
 * Page with one button that shows a MessageBoxEx with fixed text and caption and no owner window
 * passed in.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Presentation;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for MessageBoxDemo.xaml
    /// </summary>
    public partial class MessageBoxExDemo : Page
    {
        public MessageBoxExDemo()
        {
            InitializeComponent();
        }

        private void ButtonBase_OnClick(object sender, RoutedEventArgs e)
        {
            MessageBoxEx.Show("Hello World", "Unparented Message Box");
        }
    }
}
