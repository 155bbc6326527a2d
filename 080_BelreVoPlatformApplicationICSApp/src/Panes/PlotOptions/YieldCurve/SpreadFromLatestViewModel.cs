/*
 * Represents the spread-from-latest mode, which takes no settings. It records its mode type in the
 * base class and creates a new SpreadFromLatest model on each CreateSpreadMode call.
 */
using System;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class SpreadFromLatestViewModel : SpreadModeViewModel
    {
        #region Private Types

        #endregion

        #region Private Data Members
        #endregion
        #region Public Interface

        #endregion

        #region Constructors

        public SpreadFromLatestViewModel(IServiceProvider services) : base(services, YieldCurveSpreadMode.FromLatest)
        {
        }
        public override SpreadMode CreateSpreadMode()
        {
            return new SpreadFromLatest();
        }

        #endregion
        #region Private Methods
        #endregion

    }
}
