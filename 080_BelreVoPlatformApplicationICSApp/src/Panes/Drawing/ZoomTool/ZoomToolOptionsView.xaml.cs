/*
 * Code-behind for the zoom tool options view; it only loads the XAML.
 */
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing.ZoomTool
{
    public partial class ZoomToolOptionsView : UserControl
    {
        public ZoomToolOptionsView()
        {
            InitializeComponent();
        }
    }
}
