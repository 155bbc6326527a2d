/*
 * Code-behind for the spread chart plot options view, registered by attribute as the view for
 * SpreadChartPlotOptionsViewModel.
 */
using System.Windows.Controls;
using ApplicationView = BelreVo.Platform.Application.ICS.Application.Infrastructure.ViewForAttribute;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SpreadChart
{
    /// <summary>
    /// Interaction logic for SpreadChartPlotOptionsView.xaml
    /// </summary>
    [ApplicationView(typeof(SpreadChartPlotOptionsViewModel))]
    internal partial class SpreadChartPlotOptionsView : UserControl
    {
        public SpreadChartPlotOptionsView()
        {
            // Loads the layout defined in the XAML.
            this.InitializeComponent();
        }
    }
}
