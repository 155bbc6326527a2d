/*
 * Code-behind for the curves plot view; the constructor only loads its markup.
 */
using System.Diagnostics.CodeAnalysis;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    /// <summary>
    /// Interaction logic for CurvesPlotView.xaml
    /// </summary>
    public partial class CurvesPlotView : UserControl
    {
        public CurvesPlotView()
        {
            InitializeComponent();
        }
    }
}
