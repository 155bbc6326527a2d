/*
 * Page whose multi-link hyperlinks open their target in the system's default handler. The click
 * handler takes the clicked Hyperlink and passes its absolute URI to Process.Start.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Presentation;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for MultilinkDemo.xaml
    /// </summary>
    public partial class MultilinkDemo : Page
    {
        public MultilinkDemo()
        {
            InitializeComponent();
        }

        private Window window;

        private void MultiLink_OnClick(object sender, RoutedEventArgs e)
        {
            Process.Start(((System.Windows.Documents.Hyperlink)e.OriginalSource).NavigateUri.AbsoluteUri);
        }
    }
}
