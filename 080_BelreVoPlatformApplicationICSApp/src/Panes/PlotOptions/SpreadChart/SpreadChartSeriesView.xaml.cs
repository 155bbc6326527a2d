/*
 * Code-behind for the spread chart series data view; it only loads the control's markup through
 * InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SpreadChart
{
    /// <summary>
    /// DataView for all series
    /// </summary>
    public partial class SpreadChartSeriesView : UserControl
    {
        public SpreadChartSeriesView()
        {
            InitializeComponent();
        }
    }
}
