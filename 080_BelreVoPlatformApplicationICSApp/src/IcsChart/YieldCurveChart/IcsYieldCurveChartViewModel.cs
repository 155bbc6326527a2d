using System;
using System.Collections.Generic;
using System.Linq;

using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.Proxies;

using AddFlags = BelreVo.Interop.WelleDorUnicode.AddFlags;
using ChildFlags = BelreVo.Interop.WelleDorUnicode.ChildFlags;
using DeleteFlags = BelreVo.Interop.WelleDorUnicode.DeleteFlags;
using ObjectType = BelreVo.Interop.WelleDorUnicode.ObjectType;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart
{
  /// <summary>
  /// Defines the <see cref="IcsYieldCurveChartViewModel" />
  /// </summary>
  public sealed class IcsYieldCurveChartViewModel : IcsChartViewModel
  {
    #region Constructors

    private IcsYieldCurveChartViewModel(YieldCurveChartProxy chartProxy, FdsChartViewModel fdsChartVm,
      IServiceProvider services) : base(chartProxy, fdsChartVm, services)
    {
      _xAxisState = this.BindProperty<YieldCurveXAxisState>(nameof(YieldCurveChartProxy.XAxisState), chartProxy);
      _xAxisState.ValueChanged += OnXAxisStateValueChanged;
    }

    #endregion

    #region Public Static Methods

    /// <summary>
    /// Creates the <see cref="IcsYieldCurveChartViewModel"/>
    /// </summary>
    /// <param name="services">The <see cref="IServiceProvider"/></param>
    /// <param name="chart">The <see cref="YieldCurveChartProxy"/></param>
    /// <returns>The <see cref="IcsYieldCurveChartViewModel"/></returns>
    public static IcsYieldCurveChartViewModel CreateViewModel(IServiceProvider services, YieldCurveChartProxy chart, FdsChartViewModel fdsChartVm)
    {
      var vm = new IcsYieldCurveChartViewModel(chart, fdsChartVm, services);
      InitializeChartViewModel(vm, services);
      var coordinator = services.GetService<ICoordinator>();
      // The x axis is built only after initialization completes successfully, and on the UI
      // thread; a faulted or cancelled initialization leaves it unbuilt.
      coordinator.ContinueOnUI(vm.EnsureInitializedAsync(), vm.CreateXAxis, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
      return vm;
    }
    #endregion

     #region Methods

    /// <summary>
    /// The method shows the XAxis labels on the chart 
    /// </summary>
    public void CreateXAxis()
    {
      if (_xAxisState != null)
      {
        // Ensure there is a correct series and apply it to the main plot's x axis.
        RebuildXAxis(_xAxisState.Value);
      }
    }

    /// <summary>
    /// Should be called when <see cref="YieldCurveChartProxy.XAxisState"/> has a new value.
    /// Rebuilds the x axis for use in the chart.
    /// Assumes all points in the state point to the same plot.
    /// </summary>
    private void OnXAxisStateValueChanged(object sender, ValueChangedEventArgs<YieldCurveXAxisState> e)
    {
      // Require at least one plot
      if (Plots.Any())
      {
        // With no plots there is no axis to attach labels to, so the change is ignored.
        RebuildXAxis(e.NewValue);
      }
    }

    /// <summary>
    /// Use the specified state to rebuild the chart's X axis labels.
    /// If the operation cannot be completed successfully, this method will not fail but will not set the chart's x axis.
    /// </summary>
    private void RebuildXAxis(YieldCurveXAxisState xAxisState)
    {
      if (!Plots.Any())
      {
        // No plots to base the x axis off of.
        return;
      }

      // Delete existing series, ignore failure
      FdsChartWrapper.DeleteObject("LabelSeries", DeleteFlags.DELETE_WITH_CHILD_FLAG);
      // Both series are deleted first so a rebuild never adds duplicate objects; when the state is
      // empty, the old labels are removed and nothing replaces them.
      FdsChartWrapper.DeleteObject("XFriendlyNamesSeries", DeleteFlags.DELETE_WITH_CHILD_FLAG);

      if (string.IsNullOrEmpty(xAxisState.LabeledPlot) || !xAxisState.Points.Any())
      {
        // There is no x axis to show.
        return;
      }

      // Create a friendly labels series.
      // A friendly label series contains mapping between tick value and tick label, which is used to create readable x axis labels on the chart.
      // e.g 1M, 6M, 1Y, 1.5Y etc.
      var orderedPoints = xAxisState.Points.OrderBy(x => x.Value).ToList();
      // Labels and ticks are taken from the same ordered list, so index i in one matches index i
      // in the other.
      IList<string> labels = orderedPoints.Select(x => x.Key).ToList();
      IList<int> ticks = orderedPoints.Select(x => x.Value).ToList();

      FdsChartWrapper.AddObject("XFriendlyNamesSeries", ObjectType.FC_SERIES, AddFlags.ADD_DIRECTIVE_DATA, "XFriendlyNamesSeries");
      FdsChartWrapper.AddObject("Labels(XFriendlyNamesSeries)", ObjectType.FC_DATA, AddFlags.ADD_STRING_DATA, string.Empty, labels);
      FdsChartWrapper.AddObject("Values(XFriendlyNamesSeries)", ObjectType.FC_DATA, AddFlags.ADD_INT_DATA, string.Empty, ticks);
      FdsChartWrapper.SetChildren("XFriendlyNamesSeries", new List<string> { "Labels(XFriendlyNamesSeries)", "Values(XFriendlyNamesSeries)" },
        ChildFlags.CHILD_DIRECTIVE);

      // Create a label series; which contains major ticks.
      // A label series is the series of labels that are shown on the x axis of the chart
      IList<string> displayLabels;
      IList<int> displayTicks;
      // For example, 120 points give everyX = 10, so a label appears at ticks 0, 10, 20 and so on
      // when a point has exactly that tick. Ticks that are not multiples of everyX are skipped.
      if (labels.Count >= 120) // if the count of the points covers >= 10 years then make 12 major ticks.
      {
        displayLabels = new List<string>();
        // Make a label every X number of ticks.
        int everyX = labels.Count / 12;
        int maxTick = ticks.Max();
        for (int i = 0; i <= maxTick; i += everyX)
        {
          int index = ticks.IndexOf(i);
          if (index != -1)
          {
            displayLabels.Add(labels[index]);
          }
        }
      }
      else if (labels.Count >= 36) // if the count of the points covers >= 3 years then show the major tick as every year including 1 month and 6 month.
      {
        // Keeps labels containing 'Y' plus 1M and 6M, for example 1M, 6M, 1Y, 1.5Y, 2Y.
        displayLabels = labels.Where(x => x.Contains('Y') || x == "1M" || x == "6M").ToList();
      }
      else // keep all the labels as they are.
      {
        displayLabels = labels;
      }

      // Equal counts mean no label was dropped, so the full tick list can be reused.
      if (displayLabels.Count == labels.Count)
      {
        displayTicks = ticks;
      }
      else
      {
        displayTicks = new List<int>();
        for (int i = 0; i < labels.Count; i++)
        {
          // Matching is by label text, so duplicate label keys would each pull in every matching
          // tick.
          if (displayLabels.Contains(labels[i]))
          {
            displayTicks.Add(ticks[i]);
          }
        }
      }

      FdsChartWrapper.AddObject("LabelSeries", ObjectType.FC_SERIES, AddFlags.ADD_DIRECTIVE_DATA, "LabelSeries");
      FdsChartWrapper.AddObject("Labels(LabelSeries)", ObjectType.FC_DATA, AddFlags.ADD_STRING_DATA, string.Empty, displayLabels);
      FdsChartWrapper.AddObject("Values(LabelSeries)", ObjectType.FC_DATA, AddFlags.ADD_INT_DATA, string.Empty, displayTicks);
      FdsChartWrapper.SetChildren("LabelSeries", new List<string> { "Labels(LabelSeries)", "Values(LabelSeries)" }, ChildFlags.CHILD_DIRECTIVE);

      // Pass the series to the x axis.
      FdsChartWrapper.SetAttribute($"FC_{xAxisState.LabeledPlot}_X_AXIS", SetFlags.Directive,
        "AxisSeries", "LabelSeries");

      // The crosshair label reads the first series of the first plot; with no series, the
      // crosshair text is left unchanged.
      var primaryPlot = Plots.First();
      var primarySeries = primaryPlot.Series.FirstOrDefault();
      if (primarySeries != null)
      {
        // Nested property tags: the crosshair index of the primary series selects the friendly
        // name from XFriendlyNamesSeries.
        var xLabel = $"<FDSProperty name=\"FDSDataLabel\" object=\"XFriendlyNamesSeries\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{primarySeries.Name}\">\">";
        FdsChartWrapper.SetAttribute($"FC_{xAxisState.LabeledPlot}_X_AXIS", SetFlags.Directive,
          "CrosshairsLabelText", xLabel);
      }
    }

    #endregion

    #region Private Fields

    private readonly BoundProperty<YieldCurveXAxisState> _xAxisState;

    #endregion
  }
}
