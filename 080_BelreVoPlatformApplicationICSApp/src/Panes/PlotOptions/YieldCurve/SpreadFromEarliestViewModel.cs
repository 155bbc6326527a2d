/*
 * Represents the spread-from-earliest mode, which takes no settings. It records its mode type in
 * the base class and creates a new SpreadFromEarliest model each time CreateSpreadMode is called.
 */
using System;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class SpreadFromEarliestViewModel : SpreadModeViewModel
    {
        #region Private Types

        #endregion

        #region Private Data Members

        #endregion

        #region Public Interface

        #endregion

        #region Constructors

        public SpreadFromEarliestViewModel(IServiceProvider services) :
            base(services, YieldCurveSpreadMode.FromEarliest)
        {
        }

        public override SpreadMode CreateSpreadMode()
        {
            return new SpreadFromEarliest();
        }

        #endregion
        #region Private Methods
        #endregion
    }
}
