/*
 * Code-behind for the yield-curve plot options view. The ViewFor attribute pairs it with
 * YieldCurvePlotOptionsViewModel, and the constructor loads its markup.
 */
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    /// <summary>
    /// Interaction logic for YieldCurvePlotOptionsView.xaml
    /// </summary>
    [ViewFor(typeof(YieldCurvePlotOptionsViewModel))]
    public partial class YieldCurvePlotOptionsView : UserControl
    {
        #region Private Data Members

        #endregion

        #region Constructors

        /// <summary>
        /// InitializeComponent must run before any element named in the markup is used.
        /// </summary>
        public YieldCurvePlotOptionsView()
        {
            InitializeComponent();
        }

        #endregion

        #region Private Methods
        #endregion
    }
}
