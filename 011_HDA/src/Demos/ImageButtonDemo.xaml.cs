using System.Windows.Controls;
using BelreVo.Platform.Presentation;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for ImageButtonDemo.xaml
    /// </summary>
    public partial class ImageButtonDemo : Page
    {
        /// <summary>
        /// Page content comes entirely from its XAML.
        /// </summary>
        public ImageButtonDemo()
        {
            InitializeComponent();
        }
    }
}
