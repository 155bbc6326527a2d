/*
 * Code-behind for the series group view; the constructor only loads the control's XAML layout.
 */
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Interaction logic for SeriesGroupView.xaml
    /// </summary>
    public partial class SeriesGroupView : UserControl
    {
        public SeriesGroupView()
        {
            this.InitializeComponent();
        }
    }
}
