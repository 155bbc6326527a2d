/*
 * Abstract view model for one series row in the plot options pane. It exposes the series' group,
 * chart-type behavior, number, resolved description, visibility, options and replace widget as
 * properties bound to a SeriesProxy. CanReplace and CanDelete are computed from the group and the
 * behavior. They are recomputed when the behavior changes, and again once the group and behavior
 * bindings finish initializing on the UI thread. Deletion is forwarded to the plot's model.
 */
using System;
using System.Diagnostics.Contracts;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Platform.Application.ICS.Application.AddSeriesWidget;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public abstract class SeriesViewModel : SeriesBaseViewModel
    {
        public const string SeriesGroupPropertyName = "SeriesGroup";

        protected readonly SeriesProxy _Series;
        protected readonly BoundProperty<SeriesGroupProxy> _SeriesGroup;

        protected readonly BoundProperty<SeriesBehavior> _ChartTypeOptions;


        private readonly ObservableProperty<SeriesOptionsViewModel> _Options;
        private readonly BoundProperty<int> _Ordinal;
        private readonly TransformedProperty<string, string> _Description;

        private readonly ObservableProperty<ReplaceSeriesWidgetViewModel> _ReplaceSeriesWidget;
        private readonly ComputedProperty<bool> _CanReplace;
        private readonly ComputedProperty<bool> _CanDelete;

        private readonly BoundProperty<bool> _isSeriesVisible;

        /// <summary>
        /// Gets the behavior object for the chartType of this series
        /// </summary>
        public SeriesBehavior ChartTypeBehavior
        {
            get { return _ChartTypeOptions.Value; }
        }

        public SeriesGroupProxy SeriesGroup
        {
            get { return _SeriesGroup.Value; }
        }

        public bool IsSeriesVisible
        {
            get { return _isSeriesVisible.Value; }
        }

        public SeriesProxy Model
        {
            get { return _Series; }
        }

        public override int Ordinal
        {
            get { return _Ordinal.Value; }
        }

        public override string Description
        {
            get { return _Description.Value; }
        }

        public override SeriesBaseOptionsViewModel Options
        {
            get { return _Options.Value; }
        }

        public override ReplaceSeriesWidgetViewModel ReplaceSeriesWidget
        {
            get { return _ReplaceSeriesWidget.Value; }
        }

        public override bool CanReplace
        {
            get { return _CanReplace.Value; }
        }

        public override bool CanDelete
        {
            get { return _CanDelete.Value; }
        }

        public SeriesViewModel(IServiceProvider services, ChartProxy chart, PlotViewModel plot, SeriesProxy series)
            : base(services, plot, series)
        {
            // Code Contracts precondition that chart is non-null; it is passed on to the replace
            // widget.
            Contract.Requires(chart != null);

            _Series = series;

            // Bind properties       

            _SeriesGroup = BindProperty<SeriesGroupProxy>(SeriesGroupPropertyName, _Series, SeriesProxy.SeriesGroupPropertyName);
            _ChartTypeOptions = BindProperty<SeriesBehavior>("ChartTypeBehavior", _Series, "ChartTypeBehavior");
            // Ordinal mirrors the series' number property on the proxy.
            _Ordinal = BindProperty<int>(OrdinalPropertyName, _Series, SeriesProxy.SeriesNumberPropertyName);
            // Whenever the proxy's description changes, the text is passed through
            // ResolveDescription.
            _Description = TransformProperty<string, string>(DescriptionPropertyName, _Series, ResolveDescription, SeriesProxy.DescriptionPropertyName);

            // Create view models

            _Options = CreateProperty<SeriesOptionsViewModel>(OptionsPropertyName, ViewModelFactory.CreateSeriesOptions(this));
            // The options view model comes from ViewModelFactory with this instance, and the
            // replace widget gets the chart, the plot's model and the series.
            _ReplaceSeriesWidget = CreateProperty<ReplaceSeriesWidgetViewModel>(ReplaceSeriesWidgetPropertyName, new ReplaceSeriesWidgetViewModel(Services, chart, Plot.Model, _Series));

            _isSeriesVisible = BindProperty<bool>("IsSeriesVisible", series, "IsSeriesVisible");

            _ChartTypeOptions.ValueChanged += (_, __) => OnChartTypeOptionsChange();

            // CanReplace depends on both the group and the behavior, so it is recomputed when
            // either property changes.
            _CanReplace = ComputeProperty<bool>(CanReplacePropertyName, CheckCanReplace);
            _CanReplace.AddDependency(this, SeriesGroupPropertyName);
            _CanReplace.AddDependency(this, "ChartTypeBehavior");

            _CanDelete = ComputeProperty<bool>(CanDeletePropertyName, CheckCanDelete);
            _CanReplace.AddDependency(this, "ChartTypeBehavior");

            var coordinator = Services.GetServiceOrThrow<ICoordinator>();
            // Bound values may not be loaded at construction. Once each binding's initialization
            // completes successfully, the dependent flags are recomputed on the UI thread.
            coordinator.ContinueOnUI(_SeriesGroup.EnsureInitializedAsync(),
                () => _CanReplace.Recompute(), System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            coordinator.ContinueOnUI(_ChartTypeOptions.EnsureInitializedAsync(),

            () => OnChartTypeOptionsChange(), System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Replacement is offered only for a series that belongs to no group and whose behavior
        /// allows it.
        /// </summary>
        private bool CheckCanReplace()
        {
            return SeriesGroup == null && ChartTypeBehavior.CanBeReplaced;
        }

        private bool CheckCanDelete()
        {
            return ChartTypeBehavior.CanBeRemoved;
        }

        /// <summary>
        /// Called on each behavior change and after the behavior binding initializes, so both flags
        /// reflect the current behavior.
        /// </summary>
        private void OnChartTypeOptionsChange()
        {
            _CanReplace.Recompute();
            _CanDelete.Recompute();
        }

        /// <summary>
        /// Null stays null, and without an IChartWrapper service the raw text is returned.
        /// Otherwise the chart resolves the text through the ResolveString action on this series.
        /// </summary>
        private string ResolveDescription(string desc)
        {
            if (desc == null)
            {
                return null;
            }

            var chart = Services.GetService<BelreVo.Platform.Application.ICS.General.IChartWrapper>();
            if (chart == null)
            {
                return desc;
            }
            
            return chart.ObjectAction<string>(_Series.Name, BelreVo.Interop.WelleDorUnicode.ActionFlags.ACTION_NO_FLAGS, "ResolveString", desc);
        }

        /// <summary>
        /// Formats the number with the SeriesIdLabelFormat resource; derived view models can
        /// override this to change the label.
        /// </summary>
        protected virtual string SeriesNumberToLabel(int seriesNumber)
        {
            return string.Format(PlotOptionsResources.SeriesIdLabelFormat, seriesNumber);
        }

        /// <summary>
        /// Hands deletion of this series to the plot's model.
        /// </summary>
        public override void DeleteAsync()
        {
            Plot.Model.DeleteSeriesAsync(_Series);
        }
    }
}
