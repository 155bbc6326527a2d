namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    using System.Diagnostics.CodeAnalysis;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for YieldCurveSpreadPlotView.xaml
    /// </summary>
    public partial class YieldCurveSpreadPlotView : UserControl
    {
        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="YieldCurveSpreadPlotView"/> class.
        /// </summary>
        public YieldCurveSpreadPlotView()
        {
            // Loads the XAML-defined layout for the spread plot options.
            this.InitializeComponent();

        }

        #endregion
    }
}
