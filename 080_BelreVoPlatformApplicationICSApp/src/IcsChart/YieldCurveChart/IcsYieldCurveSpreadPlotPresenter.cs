/*
 * Plot presenter for the spread plot of a yield curve chart. It binds the plot's spread mode and
 * spread-against series name, plus the chart's primary identifiers and graph-all flag, and each
 * change re-runs the updates that depend on it. Once base initialization completes on the UI
 * thread, it titles the Y axis, shows the footer, tags its left label, then runs both updates.
 */
using System;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart
{
  public class IcsYieldCurveSpreadPlotPresenter : IcsPlotViewModel
  {
    #region Constructors

    public IcsYieldCurveSpreadPlotPresenter(SpreadPlotProxy plot, ChartProxy chartProx, IcsChartViewModel chartParentVM, IServiceProvider services)
    : base(plot, chartProx, chartParentVM, services)
    {
      _spreadMode = this.BindProperty<SpreadMode>(nameof(SpreadPlotProxy.SpreadMode), plot, nameof(SpreadPlotProxy.SpreadMode));
      _primaryIdentifierState = this.BindProperty<IdentifiersState>(nameof(ChartProxy.PrimaryIdentifiersState), chartProx);
      _spreadAgainstSeriesName = this.BindProperty<string>(nameof(SpreadPlotProxy.SpreadAgainstSeriesName), plot);
      _isGraphAllMode = this.BindProperty<bool>(nameof(YieldCurveChartProxy.IsGraphAllMode), chartProx);

      // Identifier changes feed both the footer text and the empty-message state, so that binding
      // gets two handlers.
      _spreadMode.ValueChanged += delegate { UpdateSpreadModeProperty(); };
      _primaryIdentifierState.ValueChanged += delegate { UpdateSpreadModeProperty(); };
      _spreadAgainstSeriesName.ValueChanged += delegate { UpdateSpreadModeProperty(); };
      _primaryIdentifierState.ValueChanged += delegate { UpdateGraphAllMode(); };
      _isGraphAllMode.ValueChanged += delegate { UpdateGraphAllMode(); };

      var coordinator = Services.GetServiceOrThrow<ICoordinator>();
      // OnInitialize runs only when EnsureInitializedAsync ran to completion; if it faults or is
      // cancelled, the axis title and footer are not set up here.
      coordinator.ContinueOnUI(EnsureInitializedAsync(), OnInitialize, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
    }
    #endregion

    #region Private Nonstatic Methods
    /// <summary>
    /// Method is called when <see cref="IcsYieldCurveSpreadPlotPresenter"/> control has been initialized.
    /// </summary>
    private void OnInitialize()
    {
      var plotYaxisName = $"FC_{_plotProx.PlotName}_Y_AXIS";
      var chart = Services.GetServiceOrThrow<IChartWrapper>();

      // FontColor is read first so the new title uses the same color as the axis text.
      var fontColor = chart.GetAttribute<string>(plotYaxisName, GetFlags.GET_NO_FLAGS, "FontColor");
      chart.SetAttribute(plotYaxisName, SetFlags.None, "TitleText", "Yield Change (bps)");
      chart.SetAttribute(plotYaxisName, SetFlags.None, "Title", "True");
      chart.SetAttribute(plotYaxisName, SetFlags.None, "TitleFontColor", fontColor);

      //Show the bottom Label
      chart.SetLabelLocationVisible(_plotProx.PlotName, LabelLocation.Footer, true);


      //Get current bottom label. Insert property(spreadModePropertyName) setting at start of bottom label
      string currentLabel = chart.GetLabelAt(_plotProx.PlotName, LabelLocation.Footer, LabelPosition.Left);
      // The tag goes in only once; later calls to UpdateSpreadModeProperty find it and leave the
      // label alone.
      if (!currentLabel.Contains(spreadModePropertyName.MakeTag()))
      {
        currentLabel = currentLabel.Insert(0, spreadModePropertyName.MakeTag());
        chart.SetLabelAt(_plotProx.PlotName, LabelLocation.Footer, LabelPosition.Left, currentLabel);
      }

      // Both updates run here so the plot reflects the current bound values without waiting for a
      // change event.
      UpdateSpreadModeProperty();
      UpdateGraphAllMode();
    }

    /// <summary>
    /// Method is called when any of the label feilds are changed
    /// </summary>
    private void UpdateSpreadModeProperty()
    {
      var chart = Services.GetServiceOrThrow<IChartWrapper>();

      //if the property isn't set in the label, set it in there
      string currentLabel = chart.GetLabelAt(_plotProx.PlotName, LabelLocation.Footer, LabelPosition.Left);

      // Same guard as in OnInitialize, so the tag is present even if this runs first; a space
      // separates it from existing text.
      if (!currentLabel.Contains(spreadModePropertyName.MakeTag()))
      {
        currentLabel = currentLabel.Insert(0, spreadModePropertyName.MakeTag() + " ");
        chart.SetLabelAt(_plotProx.PlotName, LabelLocation.Footer, LabelPosition.Left, currentLabel);
      }

      string spreadLabel;
      switch (SpreadMode.SpreadModeType)
      {
        case YieldCurveSpreadMode.AgainstSpecificSeries:
          // With no active identifiers the ticker name is empty; otherwise the first active
          // identifier is used, and its company name comes from the ticker metadata cache.
          string tickerName = PrimaryIdentifierState.ActiveIdentifiers.FirstOrDefault(string.Empty);
          spreadLabel = $"Spread Against: {Services.GetService<TickerMetadataCache>().GetMetadata(tickerName).CompanyName} ({tickerName})"; //spread against idx 0
          break;
        case YieldCurveSpreadMode.FromEarliest:
        case YieldCurveSpreadMode.FromLatest:
        case YieldCurveSpreadMode.Sequential:
          // The ordered modes show the mode's display text and an embedded chart property tag
          // naming the spread-against series, so the chart fills in that series' label.
          spreadLabel = $"Spread: {SpreadMode.SpreadModeType.GetDisplayDescription()} (<FDSProperty name=\"FDSLabel\" object=\"{_spreadAgainstSeriesName.Value}\">)";
          break;
        case YieldCurveSpreadMode.BaseCurve:
          spreadLabel = $"Spread: {SpreadMode.SpreadModeType.GetDisplayDescription()}";
          break;
        default:
          // Any mode type not listed here throws.
          throw new ArgumentOutOfRangeException();
      }

      // Setting the property recursively on the plot is what puts spreadLabel into the footer
      // through the tag inserted above.
      chart.SetAttribute(_plotProx.PlotName, SetFlags.Recurse, spreadModePropertyName, spreadLabel);
    }

    private void UpdateGraphAllMode()
    {
      var chart = Services.GetServiceOrThrow<IChartWrapper>();
      if (_isGraphAllMode.Value)
      {
        //if mode is on, override default empty message
        AddOverrideEmptyMessage(PlotState.Normal, "Enter Additional Curve Symbols");

        //Clear the message on the origional plot (so it doesn't appear outside the columns)
        bool clearEmptyMessage = PrimaryIdentifierState.Identifiers.Count() <= 1;
        // ForceEmptyMessage is true with zero or one primary identifier and false with two or
        // more; for example, three identifiers give false.
        chart.SetAttribute(Name, SetFlags.None, "ForceEmptyMessage", clearEmptyMessage);
      }
      else
      {
        //if mode is off, use default empty message
        RemoveOverrideEmptyMessage(PlotState.Normal);
        chart.SetAttribute(Name, SetFlags.None, "ForceEmptyMessage", false);
      }
    }
    #endregion

    #region Nonpublic Properties

    IdentifiersState PrimaryIdentifierState { get { return _primaryIdentifierState.Value; } }

    SpreadMode SpreadMode { get { return _spreadMode.Value; } }

    #endregion

    #region Private Fields

    /// <summary>
    /// Name of the chart property that carries the spread footer text; MakeTag turns it into the
    /// tag embedded in the label.
    /// </summary>
    private const string spreadModePropertyName = "YIELD_CURVE_SPREAD_MODE";
    private const LabelPosition spreadModePosition = LabelPosition.Left;
    private const LabelLocation spreadModeLocation = LabelLocation.Footer;

    private readonly BoundProperty<SpreadMode> _spreadMode;
    private readonly BoundProperty<IdentifiersState> _primaryIdentifierState;
    private readonly BoundProperty<string> _spreadAgainstSeriesName;
    private readonly BoundProperty<bool> _isGraphAllMode;

    #endregion
  }
}
