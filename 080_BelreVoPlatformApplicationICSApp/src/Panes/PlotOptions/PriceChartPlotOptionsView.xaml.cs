/*
 * Code-behind for the price chart plot options view, which is marked through ViewFor as the view
 * for PriceChartPlotOptionsViewModel.
 */
using System.Diagnostics.CodeAnalysis;
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Interaction logic for PriceChartPlotOptionsView.xaml
    /// </summary>
    [ViewFor( typeof( PriceChartPlotOptionsViewModel ) )]
    partial class PriceChartPlotOptionsView : UserControl
    {
        /// <summary>
        /// InitializeComponent loads the control's XAML layout.
        /// </summary>
        public PriceChartPlotOptionsView()
        {
            InitializeComponent();
        }
    }
}
