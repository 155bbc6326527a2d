namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartLabels
{
    using ChartApplication;
    using ICS.Model.Logging;
    using General.ChartTypeBehavior;
    using Core;
    using General;
    using Messages;
    using Model.Proxies;
    using GalaSoft.MvvmLight.Command;
    using Model;
    using System;
    using System.Collections.Generic;
    using System.Windows.Input;
    using General.Utilities;
    using System.Linq;

    /// <summary>
    /// The view-model for the chart labels pane.
    /// </summary>
    class ChartLabelsPaneViewModel : PaneViewModel
    {
        /// <summary>
        /// FdsStats property name.
        /// </summary>
        public static readonly string FdsStatsPropertyName = "FdsStats";

        private readonly EngineProxy _engineProx;
        private readonly ChartProxy _chartProx;
        /// <summary>
        /// Creates a view model that works with the charts model.
        /// </summary>
        public ChartLabelsPaneViewModel(EngineProxy engineProx, IServiceProvider services) : base(services)
        {
            if (engineProx == null)
            {
                throw new ArgumentNullException("engineProx");
            }

            // The chart is captured once here; a later change of the engine's current chart is not
            // followed by this instance.
            if (engineProx.CurrentChartProxy == null)
            {
                throw new ArgumentException("The engine proxy's chart proxy is null");
            }

            _engineProx = engineProx;
            _chartProx = engineProx.CurrentChartProxy;

            Title = ChartLabelsResources.ChartLabelsTitle;
            ImageName = "SvgIcons/label.svg";

            _endOfLineLabelsMode = BindProperty<EndOfLineLabelsType>(ICS_Chart.EndOfLineLabelsModePropertyName, _chartProx);
            _openChartOptionsCommand = new RelayCommand(OpenChartOptionsDialogCommandHandler);
            _chartTypeOptions = BindProperty<ChartBehavior>("ChartTypeBehavior", _chartProx);
            _statsDisplayMode = BindProperty<StatsDisplayType>(ICS_Chart.StatsDisplayModePropertyName, _chartProx);
            _labelPos = BindProperty<LabelPosition>(ICS_Chart.LabelPosPropertyName, _chartProx);
            // Recomputed whenever ChartTypeBehavior changes on this view model, so the mode
            // options follow the chart type.
            _endOfLineLabelsModeOptions = TransformProperty<ChartBehavior, IEnumerable<EndOfLineLabelsType>>("EndOfLineLabelsModeOptions",
                                                                                                            this,
                                                                                                            GetActiveEndOfLineLabelsTypes,
                                                                                                            "ChartTypeBehavior");

            // The new value of the stats proxy is ignored; each change builds a new stats view
            // model from the captured chart.
            _fdsStats = TransformProperty<FDSStatsSeriesPropertyInfoProxy, FdsStatsViewModel>(
                FdsStatsPropertyName,
                _chartProx,
                proxy => new FdsStatsViewModel(services, _chartProx),
                ChartProxy.FdsStatsProxyPropertyName
            );

            //When the user changes the way they want stats values to show on lines, log it and update the proxy.
            _statsDisplayMode.ValueChanged += (sender, args) =>
            {
                LogUsageUtilities.TryLogAsJsonValue(
                   LoggingConstants.UsageLogging,
                   nameof(StatsDisplayMode),
                   () => new
                   {
                       StatsTypeChangedTo = args.NewValue.GetDescription(),
                       guiFilePath = _chartProx.DocumentInfo.GuiFilePathInfo.ToString(),
                       chartTypeBehaviorKey = _chartProx.ChartTypeBehaviorKey,
                   }
                );
                // Runs for every stats mode change, whether set here or coming from the model.
                _chartProx.UpdatePropertiesOnlyAsync();
            };

            //When the user changes the position of the stats labels, log it and update proxy.
            _labelPos.ValueChanged += (sender, args) =>
            {
                // Position changes are logged and pushed only while stats appear as line labels;
                // in other modes the position is kept but nothing is updated.
                if (StatsDisplayMode == StatsDisplayType.FirstSeries)
                {
                    LogUsageUtilities.TryLogAsJsonValue(
                       LoggingConstants.UsageLogging,
                       "StatsPositionChanged",
                       () => new
                       {
                           PositionTypeChangedTo = args.NewValue.ToString(),
                           guiFilePath = _chartProx.DocumentInfo.GuiFilePathInfo.ToString(),
                           chartTypeBehaviorKey = _chartProx.ChartTypeBehaviorKey,
                       }
                   );
                    _chartProx.UpdatePropertiesOnlyAsync();
                }
            };
            // The weak binding does not keep this view model alive through the chart; updateNow
            // sets IsEnabled from the current state immediately.
            _chartProx.WeakBind(this, c => c.IsEmpty, isEmpty => IsEnabled = !isEmpty, initialize: true);
        }

        /// <summary>
        /// Get a view model for the Advanced Labels dialog.
        /// </summary>
        internal ICS.Application.ChartLabels.AdvancedLabelsDialog.AdvancedLabelsDialogViewModel GetAdvancedLabelsDialogVM()
        {
            var dialogViewModel = new ICS.Application.ChartLabels.AdvancedLabelsDialog.AdvancedLabelsDialogViewModel(_chartProx, _engineProx.PropertyLibraryProx, Services);

            return dialogViewModel;
        }

        internal IServiceProvider GetServices()
        {
            return this.Services;
        }

        /// <summary>
        /// Gets the available stats display modes.
        /// </summary>
        public IEnumerable<StatsDisplayType> StatsDisplayModeOptions
        {
            // Lists every enum value, with no filtering by chart type, unlike the end-of-line
            // options.
            get { return Enum.GetValues(typeof(StatsDisplayType)).Cast<StatsDisplayType>(); }
        }

        /// <summary>
        /// Get the label postion types.
        /// </summary>
        public IEnumerable<LabelPosition> LabelPositions
        {
            get { return Enum.GetValues(typeof(LabelPosition)).Cast<LabelPosition>(); }
        }

        /// <summary>
        /// Gets or sets what the stats display mode is on the plot lines
        /// </summary>
        public StatsDisplayType StatsDisplayMode
        {
            get { return _statsDisplayMode.Value; }
            // The setter only starts the async update; the getter changes once the bound property
            // reports the new model value.
            set { _chartProx.SetStatsDisplayModeAsync(value); }
        }

        /// <summary>
        /// Gets or sets the location of the stats label.
        /// </summary>
        public LabelPosition LabelPos
        {
            get { return _labelPos.Value; }
            set { _chartProx.SetStatsLabelPositionAsync(value); }
        }

        /// <summary>
        /// Gets the view model containing the stats portion of a data item in the model.
        /// </summary>
        public FdsStatsViewModel FdsStats
        {
            get { return _fdsStats.Value; }
        }

        /// <summary>
        /// Gets the collection of end-of-line labels mode options that are valid for the current chart type.
        /// </summary>
        public IEnumerable<EndOfLineLabelsType> EndOfLineLabelsModeOptions
        {
            get { return _endOfLineLabelsModeOptions.Value; }
        }

        /// <summary>
        /// Gets or sets the end-of-line labels mode.
        /// </summary>
        public EndOfLineLabelsType EndOfLineLabelsMode
        {
            get { return _endOfLineLabelsMode.Value; }
            set { _chartProx.SetEndOfLineLabelsModeAysnc(value); }
        }

        /// <summary>
        /// Gets the chart type behavior instance from the models.
        /// </summary>
        public ChartBehavior ChartTypeBehavior
        {
            get { return _chartTypeOptions.Value; }
        }

        /// <summary>
        /// A command that will open the chart options plot-manipulation dialog with a given chart behavior to use.
        /// </summary>
        public ICommand OpenChartOptionsDialogCommand
        {
            get { return _openChartOptionsCommand; }
        }

        private void OpenChartOptionsDialogCommandHandler()
        {
            var messenger = this.Services.GetService<GalaSoft.MvvmLight.Messaging.IMessenger>();
            messenger.Send(new ChartOptionsDialogMessage(_chartProx, typeof(Dialogs.ChartOptions.LineLabelsViewModel)));
        }

        private static IEnumerable<EndOfLineLabelsType> GetActiveEndOfLineLabelsTypes(ChartBehavior behavior)
        {
            // With no behavior known yet, an empty list is offered instead of throwing.
            if (behavior == null)
            {
                return new EndOfLineLabelsType[0];
            }

            // These two last-point modes are never offered here, even when the chart type supports
            // them.
            EndOfLineLabelsType[] excludeFromList = {
                EndOfLineLabelsType.LatestValue,
                EndOfLineLabelsType.LatestValueOnAxis
            };

            return behavior.SupportedEndOfLineLabelsTypes.Except(excludeFromList);
        }

        private readonly BoundProperty<StatsDisplayType> _statsDisplayMode;
        private readonly BoundProperty<LabelPosition> _labelPos;
        private readonly TransformedProperty<FDSStatsSeriesPropertyInfoProxy, FdsStatsViewModel> _fdsStats;
        private readonly TransformedProperty<ChartBehavior, IEnumerable<EndOfLineLabelsType>> _endOfLineLabelsModeOptions;
        private readonly BoundProperty<EndOfLineLabelsType> _endOfLineLabelsMode;
        private readonly BoundProperty<ChartBehavior> _chartTypeOptions;
        private readonly RelayCommand _openChartOptionsCommand;
    }
}
