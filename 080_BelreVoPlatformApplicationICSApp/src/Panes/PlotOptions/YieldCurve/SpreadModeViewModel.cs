/*
 * Base for the spread-mode view models, and the factory that builds them from a model setting.
 * Create maps the setting's mode type to the matching subclass, and each subclass's
 * CreateSpreadMode turns it back into a model spread mode. The two directions must stay in step
 * when a mode is added. The mode type is fixed at construction and exposed unchanged.
 */
using System;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.General;
using SpreadMode = BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve.SpreadMode;
using AgainstSeries = BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve.AgainstSeries;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public abstract class SpreadModeViewModel : ViewModelBase
    {
        #region Private Types

        #endregion

        #region Private Data Members
        #endregion
        #region Public Interface

        public YieldCurveSpreadMode SpreadModeType => _spreadModeType;
        /// <summary>
        /// In every subclass shown, each call returns a new model object built from the current
        /// settings.
        /// </summary>
        public abstract SpreadMode CreateSpreadMode();
        #endregion

        #region Constructors

        protected SpreadModeViewModel(IServiceProvider services, YieldCurveSpreadMode spreadModeType) : base(services)
        {
            _spreadModeType = spreadModeType;
        }
        #endregion

        #region Private Methods
        public static SpreadModeViewModel Create(SpreadMode modelSetting, IServiceProvider services,
            YieldCurveChartProxy chart, SpreadPlotProxy plot)
        {
            // All four arguments must be non-null, although only the base-curve and against-series
            // branches use chart and plot.
            System.Diagnostics.Contracts.Contract.Requires(modelSetting != null, "null != modelSetting");
            System.Diagnostics.Contracts.Contract.Requires(services != null, "null != services");
            System.Diagnostics.Contracts.Contract.Requires(chart != null, "null != chart");
            System.Diagnostics.Contracts.Contract.Requires(plot != null, "null != plot");

            switch (modelSetting.SpreadModeType)
            {
                case YieldCurveSpreadMode.FromLatest:
                    return new SpreadFromLatestViewModel(services);
                case YieldCurveSpreadMode.FromEarliest:
                    return new SpreadFromEarliestViewModel(services);
                case YieldCurveSpreadMode.Sequential:
                    return new SequentialSpreadViewModel(services);
                case YieldCurveSpreadMode.BaseCurve:
                    return new BaseCurveViewModel(services, chart);
                case YieldCurveSpreadMode.AgainstSpecificSeries:
                    // This cast needs the setting to be an AgainstSeries whenever its type reports
                    // AgainstSpecificSeries; otherwise it throws InvalidCastException.
                    return new AgainstSeriesViewModel(services,
                        ((AgainstSeries)modelSetting).SeriesNumber, chart, plot);
                default:
                    // A mode type with no case above ends here with an exception.
                    throw new ArgumentOutOfRangeException();
            }
        }
        #endregion

        #region Private Data Members
        private readonly YieldCurveSpreadMode _spreadModeType;
        #endregion
        #region Private Methods
        #endregion
    }
}
