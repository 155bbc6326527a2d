namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    using System.Diagnostics.CodeAnalysis;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for YieldCurveSpreadSeriesView.xaml
    /// 
    /// </summary>
    public partial class YieldCurveSpreadSeriesView : UserControl
    {
        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="YieldCurveSpreadSeriesView"/> class.
        /// </summary>
        public YieldCurveSpreadSeriesView()
        {
            // Loads the XAML-defined layout for a spread series row.
            this.InitializeComponent();

        }

        #endregion
    }
}
