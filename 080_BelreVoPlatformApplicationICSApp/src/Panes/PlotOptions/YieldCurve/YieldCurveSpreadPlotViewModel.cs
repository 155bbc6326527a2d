/*
 * Presents one spread plot in the yield curve plot options. It exposes the plot's current spread
 * mode in two forms, as a mode type and as a view model built for that mode, and lists the mode
 * types a user may pick. Both forms are derived from the plot's SpreadMode property. Setting
 * SpreadModeType does not store a value here; it asks the plot to change its mode.
 */
namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    using Core;
    using General;
    using Infrastructure;
    using Model;
    using Model.ChartTypes.YieldCurve;
    using System.Collections.Generic;
    using System.Linq;
    using System;
    using Model.Proxies;
    using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

    /// <summary>
    /// Presents a Yield Curve spread plot for the plot options view
    /// </summary>
    public class YieldCurveSpreadPlotViewModel : PlotViewModel 
    {
        #region Fields
        
        /// <summary>
        /// The chart of the plot options, passed to SpreadModeViewModel.Create.
        /// </summary>
        private readonly YieldCurveChartProxy _chart;
        private readonly SpreadPlotProxy _plot;
        private readonly TransformedProperty<Model.ChartTypes.YieldCurve.SpreadMode, SpreadModeViewModel> _spreadMode;
        private readonly TransformedProperty<Model.ChartTypes.YieldCurve.SpreadMode,
            YieldCurveSpreadMode> _spreadModeType;

        #endregion
        #region Public Properties

        public IEnumerable<YieldCurveSpreadMode> SelectableSpreadModes
        {
            get
            {
                // Modes marked with ApplicationControlledOptionAttribute are filtered out, so they
                // are never offered in this list.
                return EnumExtensionMethods.EnumAsEnumerable<YieldCurveSpreadMode>(typeof(YieldCurveSpreadMode)).Where(
                    (mode => mode.GetAttribute<ApplicationControlledOptionAttribute>() == null));
            }
        }
        public SpreadModeViewModel SpreadModeVM
        {
            get
            {
                return this._spreadMode.Value;
            }
        }

        public YieldCurveSpreadMode SpreadModeType
        {
            get
            {
                return this._spreadModeType.Value;
            }
            set
            {
                // Builds a new SpreadMode from the chosen type, passing null as the second
                // argument, and hands it to the plot without awaiting. The getter keeps returning
                // the old type until the plot's SpreadMode changes.
                this._plot.SetSpreadModeAsync(global::BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve.SpreadMode.Create(value, null));
            }
        }
        public override bool CanDelete
        {
            get { return true; }
        }
        /// <summary>
        /// Series cannot be added to a spread plot from the options view, but the plot itself can
        /// be deleted.
        /// </summary>
        public override bool CanAddSeries
        {
            get { return false; }
        }
        public override string PlotIdLabel
        {
            get { return "Spread: "; }
        }
        #endregion

        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="services">The services provider</param>
        /// <param name="plotOptions">The plot options</param>
        /// <param name="plot">A plot to view</param>
        /// <exception cref="ArgumentNullException"><paramref name="services"/>, or <paramref name="plot"/> is null.
        /// </exception>
        public YieldCurveSpreadPlotViewModel(IServiceProvider services, YieldCurvePlotOptionsViewModel plotOptions,
            SpreadPlotProxy plot) 
            : base(services, plotOptions, plot)
        {
            this._plot = plot;
            // The chart comes from the plot options, not from the plot, and is passed into every
            // spread mode view model.
            this._chart = plotOptions.Chart;
            Func<Model.ChartTypes.YieldCurve.SpreadMode, SpreadModeViewModel> modeToVM = spreadMode => SpreadModeViewModel.Create(spreadMode, this.Services, this._chart, plot);
            this._spreadMode = TransformProperty<Model.ChartTypes.YieldCurve.SpreadMode, SpreadModeViewModel>("SpreadModeVM", plot, nameof(plot.SpreadMode), modeToVM);
            // Both transformed properties watch the same plot property, so SpreadModeVM and
            // SpreadModeType are rebuilt from the same SpreadMode value.
            this._spreadModeType = TransformProperty<Model.ChartTypes.YieldCurve.SpreadMode, YieldCurveSpreadMode>("SpreadModeType", plot, nameof(plot.SpreadMode),
                spreadmode => spreadmode.SpreadModeType);

        }
        #endregion

    }
}
