/*
 * Represents the sequential spread mode, which has no settings of its own. The view model only
 * records its mode type and builds a new SequentialSpread model on request.
 */
using System;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class SequentialSpreadViewModel : SpreadModeViewModel
    {
        #region Private Types

        #endregion

        #region Private Data Members

        #endregion

        #region Public Interface

        #endregion

        #region Constructors

        public SequentialSpreadViewModel(IServiceProvider services) : base(services, YieldCurveSpreadMode.Sequential)
        {
        }

        public override SpreadMode CreateSpreadMode()
        {
            return new SequentialSpread();
        }

        #endregion

        #region Private Methods
        #endregion
    }
}
