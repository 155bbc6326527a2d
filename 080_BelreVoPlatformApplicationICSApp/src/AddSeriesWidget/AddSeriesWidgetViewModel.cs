/*
 * Lets the user add a data series to a chart, either to an existing plot or to a newly created
 * one. The view model mirrors the chart's plot list into PlotData entries. It builds PlotOptions
 * from those entries, plus a "New Plot" entry when the chart type allows more plots. The selected
 * option decides which series the embedded series browser offers and where a picked series or a
 * lookup result goes. On the new-plot path the chart adds the plot first; the coordinator then
 * runs the follow-up on the UI thread against the last plot the user can modify. CanAddSeries
 * stops a second add from starting while one is still running.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.SeriesBrowser;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Service;
using GalaSoft.MvvmLight.Command;
using Newtonsoft.Json;
using ICoordinator = BelreVo.Platform.Application.ICS.Model.ICoordinator;

namespace BelreVo.Platform.Application.ICS.Application.AddSeriesWidget
{
  public class AddSeriesWidgetViewModel : ViewModelBase
  {
    /// <summary>
    /// Set once in the constructors; every add, lookup, delete and frequency path reads this chart.
    /// </summary>
    private readonly ChartProxy _chart;
    private ObservableProperty<SeriesBrowserViewModel> _seriesBrowserVM;
    private ObservableProperty<PlotOption> _selectedItem;
    private RelayCommand _openSeriesLookUpCommand;
    /// <summary>
    /// One PlotData per entry in the chart's PlotProxies property; any change to this collection
    /// rebuilds PlotOptions.
    /// </summary>
    private TransformedCollectionProperty<PlotProxy, PlotData> _plotData;
    private ObservableProperty<ObservableCollection<PlotOption>> _plotOptions;
    private ObservableProperty<bool> _canAddSeries;
    private ObservableProperty<bool> _canUseSeriesLookup;

    /// <summary>
    /// True when built for the whole chart, so the user picks the plot; false when bound to one
    /// plot. It also picks the usage-log label, "toolbar" or "lhp".
    /// </summary>
    public bool CanSelectPlot { get; private set; }

    protected ChartProxy Chart => _chart;

    public SeriesBrowserViewModel SeriesBrowserVM => _seriesBrowserVM.Value;

    public PlotOption SelectedItem
    {
      get => _selectedItem.Value;
      set => _selectedItem.Value = value;
    }

    public ICommand OpenSeriesLookUpCommand => _openSeriesLookUpCommand;

    public ObservableCollection<PlotOption> PlotOptions
    {
      get => _plotOptions.Value;
      set => _plotOptions.Value = value;
    }

    /// <summary>
    /// Resolves the target from SelectedItem. For NewPlotOption it adds a plot named "ICS Plot"
    /// and, only if that completes, adds the series to the last modifiable plot. For PlotData it
    /// adds straight to that plot. With no selection it returns a finished no-op task, so
    /// OnAddSeries still re-enables adding.
    /// </summary>
    protected virtual Task AddSeriesAsync(string seriesId)
    {
      if (SelectedItem is NewPlotOption)
      {
        Task t = Chart.AddPlotAsync("ICS Plot");
        // Schedule the next part to run on the UI thread
        return Services.GetService<ICoordinator>()
              .ContinueOnUI(
                 t,
                 () =>
                 {
                   return GetLastCanAddSeriesPlot().AddSeriesAsync(seriesId);
                 },
                 TaskContinuationOptions.OnlyOnRanToCompletion);
      }

      if (SelectedItem is PlotData)
      {
        return ((PlotData)SelectedItem).Plot.AddSeriesAsync(seriesId);
      }

      return Tasks.NoOp;
    }

    public bool CanAddSeries
    {
      get => _canAddSeries.Value;
      set => _canAddSeries.Value = value;
    }

    public bool CanUseSeriesLookup
    {
      get => _canUseSeriesLookup.Value;
      set => _canUseSeriesLookup.Value = value;
    }

    /// <summary>
    /// The ticker is the price chart's primary identifier, otherwise empty. On the new-plot path
    /// the dialog opens only after two chained steps, adding the plot and then initializing it. It
    /// passes addedToNewPlot as true so that a failed lookup removes the plot again.
    /// </summary>
    private void OpenSeriesLookUpCommandHandler()
    {
      // default functionality is to choose the ticker of the first price chart
      var primaryTicker = string.Empty;
      if (Chart is PriceChartProxy priceChartProxy)
      {
        primaryTicker = priceChartProxy.PrimaryActiveIdentifier;
      }

      if (SelectedItem is NewPlotOption)
      {
        // Add new plot
        ICoordinator coordinator = Services.GetServiceOrThrow<ICoordinator>();
        Task<PlotProxy> t = Chart.AddPlotAsync("ICS Plot");
        // Initialization runs on the UI thread and only after a successful add; the lookup
        // continuation waits on this task rather than on the add.
        Task addedPlotTask = coordinator.ContinueOnUI(t, plotProx => plotProx.EnsureInitializedAsync(),
                                                      TaskContinuationOptions.OnlyOnRanToCompletion);
        // Launch series look up dialog after new plot is added and initialized
        coordinator.ContinueOnUI(
           addedPlotTask,
           () => OpenSeriesLookup(GetLastCanAddSeriesPlot().PlotName, primaryTicker, true),
           TaskContinuationOptions.OnlyOnRanToCompletion);
      }
      else if (SelectedItem is PlotData)
      {
        var plotData = (PlotData)SelectedItem;
        OpenSeriesLookup(plotData.PlotName, primaryTicker, false);
      }
    }

    /// <summary>
    /// Asks the chart for an adapter for the plot and ticker; the callback logs usage and opens the
    /// dialog. On success it rebuilds the adapter from the returned JSON and hands it to the chart
    /// for the same plot. On any other status it deletes the last modifiable plot, but only when
    /// that plot was created for this lookup.
    /// </summary>
    protected virtual void OpenSeriesLookup(string plotName, string ticker, bool addedToNewPlot)
    {
      Action<ICS_Adapter> cb = adapter =>
      {
        // See if the Series Lookup button or the DataViewer Series Lookup link is being used to open the Series Lookup dialog
        string seriesLookupMethod = CanSelectPlot ? "toolbar" : "lhp";

        LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new { msg = seriesLookupMethod });

        var seriesLookupRes = Services.GetService<IDialogServices>().LaunchSeriesLookUpDialog(adapter);
        if (seriesLookupRes.Status == IcsServiceStatus.Success)
        {
          adapter = ICS_Adapter.FromJson(seriesLookupRes.Value);
          foreach (ICS_Adapter.Data dataItem in adapter.DataItems)
          {
            // For example, an item that comes back as SS_NEW reaches ProcessAdapterAsync as
            // SS_UPDATED; items in other states pass through unchanged.
            if (dataItem.State == ICS_Adapter.Data.SeriesState.SS_NEW)
            {
              dataItem.State = ICS_Adapter.Data.SeriesState.SS_UPDATED;
            }
          }

          // The returned task is not awaited, so the callback ends before the chart finishes
          // processing.
          Chart.ProcessAdapterAsync(plotName, adapter);
        }
        else
        {
          if (addedToNewPlot)
          {
            Chart.DeletePlotAsync(GetLastCanAddSeriesPlot());
          }
        }
      };
      Chart.RequestAdapterAsync(plotName, ticker, cb);
    }

    /// <summary>
    /// Handles the browser's SeriesSelected event. It returns early when nothing is selected or an
    /// add is already in flight, so a second selection during an add is dropped rather than queued.
    /// </summary>
    private void OnAddSeries(object sender, System.EventArgs args)
    {
      if (SeriesBrowserVM.SelectedSeries == null || !CanAddSeries)
      {
        return;
      }

      CanAddSeries = false;
      Task t = AddSeriesAsync(SeriesBrowserVM.SelectedSeries.SeriesId);
      // The flag is restored however the add ends, including failure or cancellation.
      Services.GetService<ICoordinator>().ContinueOnUI(t, () => CanAddSeries = true, TaskContinuationOptions.None);
    }

    /// <summary>
    /// Last with a predicate throws InvalidOperationException when no plot in the chart can be
    /// modified by the user.
    /// </summary>
    private PlotProxy GetLastCanAddSeriesPlot()
    {
      // Should have atleast one that can be modified
      return Chart.PlotProxies.Last(x => x.CanBeModifiedByUser);
    }

    /// <summary>
    /// The chart-wide form leaves SelectedItem empty until SetPlotOptions picks the first option.
    /// </summary>
    public AddSeriesWidgetViewModel(System.IServiceProvider services, ChartProxy chart) : base(services)
    {
      Contract.Requires(chart != null);
      _chart = chart;

      InitObservableProperties();
      CanSelectPlot = true;
    }

    /// <summary>
    /// Bound to one plot: it selects that plot's PlotData, so SelectedItem stays null if the plot
    /// is not among the chart's plots.
    /// </summary>
    public AddSeriesWidgetViewModel(System.IServiceProvider services, ChartProxy chart, PlotProxy plot) : base(services)
    {
      Contract.Requires(chart != null);
      _chart = chart;
      InitObservableProperties();

      SelectedItem = _plotData.SingleOrDefault(pd => pd.Plot == plot);
      CanSelectPlot = false;
    }

    /// <summary>
    /// Must run before anything reads _plotData; the second constructor selects from it right after
    /// this call. Once EnsureInitializedAsync completes, it fills PlotOptions on the UI thread if
    /// plots already exist; later plot changes arrive through CollectionChanged.
    /// </summary>
    private void InitObservableProperties()
    {
      _openSeriesLookUpCommand = new RelayCommand(OpenSeriesLookUpCommandHandler);

      _seriesBrowserVM = CreateProperty("SeriesBrowserVM", new SeriesBrowserViewModel(Services));
      // Picking a series in the browser starts an add at once.
      _seriesBrowserVM.Value.SeriesSelected += OnAddSeries;
      _selectedItem = CreateProperty<PlotOption>("SelectedItem");
      _canAddSeries = CreateProperty("CanAddSeries", true);
      _plotOptions = CreateProperty("PlotOptions", new ObservableCollection<PlotOption>());
      _canUseSeriesLookup = CreateProperty("CanUseSeriesLookup", true);

      _plotData = TransformCollection<PlotProxy, PlotData>(
         ChartProxy.PlotProxiesPropertyName,
         _chart,
         p => new PlotData(p));
      _plotData.Value.CollectionChanged += (obj, args) => { SetPlotOptions(); };
      // Each selection change narrows the browser's series and the lookup availability to the new
      // target.
      _selectedItem.ValueChanged += (_, __) => { OnSelectedItemChange(); };

      Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(
         EnsureInitializedAsync(),
         () =>
         {
           if (_plotData.Count > 0)
           {
             SetPlotOptions();
           }
         },
         TaskContinuationOptions.OnlyOnRanToCompletion);

      // Tracks the chart's Frequency so later changes reach the browser; the direct call right
      // after sets the starting value.
      BindProperty<FrequencySetting>("Frequency", _chart).ValueChanged += (_, __) => { RecomputeRelevantFrequency();};
      RecomputeRelevantFrequency();
    }

    /// <summary>
    /// An existing plot offers the series its chart type supports, and lookup is allowed only if
    /// that subset allows it. NewPlotOption or no selection falls back to the Empty subset for
    /// both.
    /// </summary>
    private void OnSelectedItemChange()
    {
      if (SelectedItem is PlotData selectedPlot)
      {
        SeriesBrowserVM.SeriesSubset = selectedPlot.Plot.ChartTypeBehavior.SupportedSeries;
        CanUseSeriesLookup =
           selectedPlot.Plot.ChartTypeBehavior.SupportedSeries.CanUseSeriesLookup;
      }
      else
      {
        SeriesBrowserVM.SeriesSubset = General.ChartTypeBehavior.SeriesSubset.Empty;
        CanUseSeriesLookup = General.ChartTypeBehavior.SeriesSubset.Empty.CanUseSeriesLookup;
      }
    }

    /// <summary>
    /// Frequency passed on to the series browser.
    /// </summary>
    protected virtual FrequencySetting GetRelevantFrequency()
    {
      return _chart.Frequency;
    }

    protected void RecomputeRelevantFrequency()
    {
      // A null frequency leaves the browser's previous frequency in place.
      if (GetRelevantFrequency() != null)
      {
        SeriesBrowserVM.RelevantFrequency = GetRelevantFrequency();
      }
    }

    /// <summary>
    /// Rebuilds the option list from scratch. For example, two plots on a chart type that can add
    /// plots gives Plot 1, Plot 2 and New Plot. An existing SelectedItem is kept, and the first
    /// option is chosen only when nothing is selected.
    /// </summary>
    private void SetPlotOptions()
    {
      if (_plotData.Value == null || Chart == null)
      {
        PlotOptions = new ObservableCollection<PlotOption>();
        return;
      }

      // Capacity counts one extra slot for a possible New Plot entry.
      var newOptions = new List<PlotOption>(_plotData.Value.Count + 1);
      newOptions.AddRange(_plotData.Value.Cast<PlotOption>());

      if (Chart.ChartTypeBehavior != null && Chart.ChartTypeBehavior.CanAddPlots)
      {
        newOptions.Add(new NewPlotOption());
      }

      PlotOptions = new ObservableCollection<PlotOption>(newOptions);
      if (SelectedItem == null)
      {
        SelectedItem = PlotOptions.FirstOrDefault();
      }
    }

    public abstract class PlotOption : ObservableObject
    {
      public abstract string DisplayName { get; }
    }

    public class NewPlotOption : PlotOption
    {
      public override string DisplayName => "New Plot";
    }

    /// <summary>
    /// Wraps one PlotProxy as a selectable option. PlotNumber is bound to the plot's own
    /// PlotNumber, and DisplayName follows it, so number 3 shows as "Plot 3".
    /// </summary>
    public class PlotData : PlotOption
    {
      private const string CanAddSeriesPropertyName = "CanAddSeries";

      private readonly PlotProxy _plot;
      private readonly BoundProperty<int> _plotNum;
      private readonly TransformedProperty<int, string> _displayName;
      private readonly ComputedProperty<bool> _canAddSeries;

      public PlotProxy Plot => _plot;

      public int PlotNumber => _plotNum.Value;

      public string PlotName => _plot.PlotName;

      public override string DisplayName => _displayName.Value;

      public bool CanAddSeries => _canAddSeries.Value;

      public PlotData(PlotProxy plot)
      {
        _plot = plot;
        _plotNum = BindProperty<int>("PlotNumber", plot, "PlotNumber");
        _displayName = TransformProperty<int, string>("DisplayName", this, numToName, "PlotNumber");
        _canAddSeries = ComputeProperty(CanAddSeriesPropertyName, ComputeCanAddSeries);
      }

      /// <summary>
      /// The plot must be modifiable by the user; a chart type behavior, when present, can further
      /// forbid adding series, and without one modifiability alone decides.
      /// </summary>
      private bool ComputeCanAddSeries()
      {
        if (Plot.ChartTypeBehavior == null)
        {
          return _plot.CanBeModifiedByUser;
        }

        return _plot.CanBeModifiedByUser && Plot.ChartTypeBehavior.CanAddSeries;
      }

      private static string numToName(int num)
      {
        return "Plot " + num;
      }
    }
  }
}
