namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    #region Using Statements

    using System.Collections;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;

    using BelreVo.Platform.Application.ICS.Application.ChartApplication;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Proxies;

    #endregion Using Statements

    /// <summary>
    /// View model to <see cref="DrawingToolboxView"/>.
    /// </summary>
    public class DrawingToolboxViewModel : PaneViewModel
    {
        #region Fields and Constants

        #region Fields

        /// <summary>
        /// Resource name of the pane's image.
        /// </summary>
        private const string DrawingPaneImageName = "SvgIcons/drawing.svg";

        /// <summary>
        /// Name of the interaction tools property.
        /// </summary>
        public const string InteractionToolsPropertyName = "InteractionTools";

        /// <summary>
        /// Name of the general tools property.
        /// </summary>
        public const string GeneralToolsPropertyName = "GeneralTools";

        /// <summary>
        /// Name of the per-series tools property.
        /// </summary>
        public const string PerSeriesToolsPropertyName = "PerSeriesTools";

        /// <summary>
        /// The drawing tool proxy.
        /// </summary>
        private readonly DrawingToolManagerProxy _ToolManager;

        /// <summary>
        /// The observable <see cref="DrawingToolCategoryViewModel"/> property.
        /// </summary>
        private readonly ObservableProperty<DrawingToolCategoryViewModel> _InteractionTools;

        /// <summary>
        /// The observable <see cref="DrawingToolCategoryViewModel"/> property.
        /// </summary>
        private readonly ComputedProperty<DrawingToolCategoryViewModel> _GeneralTools;

        /// <summary>
        /// The observable <see cref="DrawingToolCategoryViewModel"/> property.
        /// </summary>
        private readonly ComputedProperty<DrawingToolCategoryViewModel> _PerSeriesTools;
        
        /// <summary>
        /// The <see cref="ChartBehavior"/> of the chart.
        /// </summary>
        private readonly BoundProperty<ChartBehavior> _ChartBehavior;

        /// <summary>
        /// Whether the chart is in interactive mode.
        /// </summary>
        private bool _isChartInteractiveMode;

        /// <summary>
        /// The chart the tools act on.
        /// </summary>
        private readonly ChartProxy _chart;
        #endregion Fields

        #endregion Fields and Constants

        /// <summary>
        /// The drawing pane of a chart: its interaction, general and per-series tools, built anew
        /// when the chart's behavior changes.
        /// </summary>
        public DrawingToolboxViewModel(System.IServiceProvider services, ChartProxy chart, bool isChartInteractiveMode)
            : base(services)
        {
            _chart = chart;
            _ToolManager = chart.DrawingToolManager;
            _isChartInteractiveMode = isChartInteractiveMode;
            Title = DrawingResources.DrawingPaneLabel;
            ImageName = DrawingPaneImageName;
            _ChartBehavior = BindProperty<ChartBehavior>(nameof(ChartBehavior), chart, nameof(ChartProxy.ChartTypeBehavior));
            _InteractionTools = CreateProperty(InteractionToolsPropertyName, BuildInteractionCategory());
            _GeneralTools = ComputeProperty(GeneralToolsPropertyName, BuildGeneralCategory);
            _PerSeriesTools = ComputeProperty(PerSeriesToolsPropertyName, BuildPerSeriesCategory);
        }

        #region Properties

        #region Computed

        /// <summary>
        /// Gets the <see cref="ChartBehavior"/> of the chart.
        /// </summary>
        private ChartBehavior ChartBehavior
        {
            get
            {
                // May be null while the chart has no behavior bound.
                return _ChartBehavior.Value;
            }
        }

        #endregion Computed

        /// <summary>
        ///  Gets or sets whether the chart is in interactive mode.
        /// </summary>
        public bool IsChartInteractiveMode
        {
            get
            {
                return _isChartInteractiveMode;
            }

            set
            {
                // Raises change notification only when the value differs, under the name bindings
                // use.
                SetProperty(ref _isChartInteractiveMode, value, "IsChartInteractiveMode");
            }
        }

        /// <summary>
        /// Gets or sets interaction tool category.
        /// </summary>
        public DrawingToolCategoryViewModel InteractionTools
        {
            get
            {
                return _InteractionTools.Value;
            }

            private set
            {
                // Assigning through the observable property raises change notification so views
                // rebind to the new category.
                _InteractionTools.Value = value;
            }
        }

        /// <summary>
        /// Gets the general tool category.
        /// </summary>
        public DrawingToolCategoryViewModel GeneralTools
        {
            get
            {
                return _GeneralTools.Value;
            }
        }

        /// <summary>
        /// Gets the per-series tool category.
        /// </summary>
        public DrawingToolCategoryViewModel PerSeriesTools
        {
            get
            {
                return _PerSeriesTools.Value;
            }
        }

        /// <summary>
        /// Gets the collection of tool categories built into the toolbox.
        /// </summary>
        public IEnumerable<DrawingToolCategoryViewModel> Categories
        {
            get
            {
                // Yields are lazy, so each enumeration reads the category values current at that
                // moment, always in the order interaction, general, per-series.
                yield return InteractionTools;
                yield return GeneralTools;
                yield return PerSeriesTools;
            }
        }

        /// <summary>
        /// Gets the command that launches the options for the toolbox and its tools.
        /// </summary>
        public ICommand OptionsCommand
        {
            // Set privately, so bindings see whatever command the view model assigns internally.
            get; private set;
        }

        #endregion Properties

        #region Functions

        /// <summary>
        /// Determines whether drawing tools are supported by the chart.
        /// </summary>
        /// <returns> If tools are supported. </returns>
        private bool ChartBehaviorSupportsDrawingTools()
        {
            // A chart with no behavior yet counts as not supporting drawing tools, so callers need
            // no separate null check.
            if (ChartBehavior == null)
                return false;
            // Only reached when a behavior exists.
            return ChartBehavior.SupportsDrawingTools;
        }

        /// <summary>
        /// Creates a drawing tool category from the list of views needed depending on whether the chart is in interactive mode.
        /// </summary>
        /// <returns>The interaction category configured for whether the chart is in interactive mode.</returns>
        private DrawingToolCategoryViewModel BuildInteractionCategory()
        {
            // The category label comes from the localized resources; the category constructor
            // throws if that lookup yields null.
            var DrawingToolCategoryView = new DrawingToolCategoryViewModel(Services, DrawingResources.InteractionCatLabel);
            // Interactive mode gets the dedicated crosshairs and zoom view models; otherwise both
            // become basic non-interactive tools keyed by their DrawingTools value, so the
            // category always holds exactly two tools.
            if (IsChartInteractiveMode)
            {
                DrawingToolCategoryView.Add(new CrosshairsToolViewModel(Services, this._ToolManager, _chart));
                DrawingToolCategoryView.Add(new ZoomToolViewModel(Services, this._ToolManager, _chart));
            }
            else
            {
                DrawingToolCategoryView.Add(new BasicNonInteractiveDrawingToolViewModel(Services, this._ToolManager, DrawingTools.Crosshairs, _chart));
                DrawingToolCategoryView.Add(new BasicNonInteractiveDrawingToolViewModel(Services, this._ToolManager, DrawingTools.Zoom, _chart));
            }
            return DrawingToolCategoryView;
        }

        /// <summary>
        /// Creates a drawing tool category from the list of views needed depending on whether the chart is in interactive mode.
        /// </summary>
        /// <returns>The drawing tool category configured for whether the chart is in interactive mode.</returns>
        private DrawingToolCategoryViewModel BuildGeneralCategory()
        {
            var DrawingToolCategoryView = new DrawingToolCategoryViewModel(Services, DrawingResources.GeneralCatLabel);
            
            // The array order is the order tools appear in the category, so reordering it reorders
            // the toolbox.
            foreach (var drawingToolViewModel in new[] {
                                                DrawingTools.Trendlines,
                                                DrawingTools.FibonacciRetracements,
                                                DrawingTools.FibonacciArc,
                                                DrawingTools.FibonacciTime,
                                                DrawingTools.FibonacciFan,
                                                DrawingTools.GannFan,
                                                DrawingTools.PriceChangeTool,
                                                DrawingTools.HorizontalReferenceLine,
                                                DrawingTools.VerticalReferenceLine,
                                                DrawingTools.Rectangle,
                                                DrawingTools.Circle,
                                                DrawingTools.Arrow,
                                                DrawingTools.TextBox })
            {
                // Every general tool takes the same mode as the toolbox at build time; a later
                // change to IsChartInteractiveMode does not alter tools already added, so the
                // category must be rebuilt.
                DrawingToolCategoryView.Add(BasicDrawingToolViewModelFactory(drawingToolViewModel, IsChartInteractiveMode));
            }
            return DrawingToolCategoryView;
        }

        /// <summary>
        /// Creates a drawing tool category from the list of views needed depending on whether the chart is in interactive mode.
        /// </summary>
        /// <returns>The drawing tool category configured for whether the chart is in interactive mode.</returns>
        private DrawingToolCategoryViewModel BuildPerSeriesCategory()
        {
            var DrawingToolCategoryView = new DrawingToolCategoryViewModel(Services, DrawingResources.PerSeriesCatLabel);
            // Same pattern as the general category, for tools that draw against a single series;
            // order here is display order.
            foreach (var drawingToolViewModel in new[] { DrawingTools.RegressionLine,
                                                         DrawingTools.MaxLine,
                                                         DrawingTools.MinLine,
                                                         DrawingTools.Average,
                                                         DrawingTools.QuadrantLines,
                                                         DrawingTools.TironeLevels,
                                                         DrawingTools.SeriesTextBox})
            {
                DrawingToolCategoryView.Add(BasicDrawingToolViewModelFactory(drawingToolViewModel, IsChartInteractiveMode));
            }
            return DrawingToolCategoryView;
        }

        /// <summary>
        /// Builds the basic drawing tool based upon the input and the contents of the chart.
        /// </summary>
        /// <param name="drawingTool">The drawing tool to build.</param>
        /// <param name="isChartInteractiveMode">Whether the chart is in interactive mode.</param>
        /// <returns>A basic ICS chart drawing tool.</returns>
        private DrawingToolViewModel BasicDrawingToolViewModelFactory(DrawingTools drawingTool, bool isChartInteractiveMode)
        {
            // Both branches construct a view model, so the result is never null and the category's
            // null check on add cannot fire from here.
            Contract.Ensures(Contract.Result<DrawingToolViewModel>() != null);

            var drawingToolViewModel = default(DrawingToolViewModel);
            // The mode is taken from the parameter, not the property, so a caller can build a tool
            // for either mode regardless of the current chart state.
            if (isChartInteractiveMode)
            {
                drawingToolViewModel = new BasicChartInteractiveDrawingToolViewModel(Services, _ToolManager, drawingTool, _chart);
            }
            else
            {
                drawingToolViewModel = new BasicNonInteractiveDrawingToolViewModel(Services, _ToolManager, drawingTool, _chart);
            }

            return drawingToolViewModel;
        }

        #endregion Functions
    }
}
