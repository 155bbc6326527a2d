namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
	using System;
	using System.Linq;
	using System.Threading.Tasks;
	using System.Windows.Input;
	using BelreVo.Platform.Application.ICS.Application.ChartApplication;
	using BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve;
	using BelreVo.Platform.Application.ICS.Application.Services;
	using BelreVo.Platform.Application.ICS.Core;
	using BelreVo.Platform.Application.ICS.Model;
	using BelreVo.Platform.Application.ICS.Model.Proxies;
	using GalaSoft.MvvmLight.Command;
	using Task = System.Threading.Tasks.Task;

	/// <summary>
	/// The base view model for the plot options application pane
	/// </summary>
	public abstract class PlotOptionsViewModel : PaneViewModel
	{
		private const string PaneImageName = "SvgIcons/plotOptions.svg";
		public const string ChartPropertyName = "Chart";
		public const string IsReadyPropertyName = "IsReady";
		public const string PlotsPropertyName = "Plots";
		public const string CanAddPlotPropertyName = "CanAddPlot";
		public const string AddPlotCommandPropertyName = "AddPlotCommand";

		private readonly IPlotOptionsViewModelFactory _ViewModelFactory;
		private readonly ObservableProperty<ChartProxy> _Chart;
		private readonly ObservableProperty<bool> _IsReady;
		private readonly TransformedCollectionProperty<PlotProxy, PlotViewModel> _Plots;
		private readonly ObservableProperty<bool> _CanAddPlot;
		private readonly ObservableProperty<ICommand> _AddPlotCommand;

		public ChartProxy Chart
		{
			get { return this._Chart.Value; }
		}
		
		public bool IsReady
		{
			get { return this._IsReady.Value; }
			private set { this._IsReady.Value = value; }
		}
		
		public NotifyingReadOnlyObservableCollection<PlotViewModel> Plots
		{
			get { return this._Plots.Value; }
		}
		
		public ICommand AddPlotCommand
		{
			get { return this._AddPlotCommand.Value; }
		}
		
		public bool CanAddPlot
		{
			get { return this._CanAddPlot.Value; }
			protected set { this._CanAddPlot.Value = value; }
		}

		/// <summary>
		/// Creates a new instance of the <see cref="PlotOptionsViewModel"/> class
		/// </summary>
		/// <param name="services">The core shell services</param>
		/// <param name="chart"> The model representing the current chart  </param>
		/// <returns>The view model for the current chart</returns>
		/// <exception cref="NotSupportedException">Thrown when the chart model provided is not a supported type</exception>
		/// <exception cref="ArgumentNullException">Thrown when any of the view model parameters are null</exception>
		/// <exception cref="ArgumentException">If the coordinator service is not available</exception>
		public static PlotOptionsViewModel CreateViewModel(IServiceProvider services, ChartProxy chart)
		{
			// The view model is returned straight away, before the chart has loaded. IsReady stays
			// false until Initialize runs.
			PlotOptionsViewModel result = CreateViewModelImpl(services, chart);
			// This throws if no coordinator is registered, so a missing service surfaces here
			// rather than later in the continuation.
			ICoordinator coord = services.GetServiceOrThrow<ICoordinator>(IcsApplicationStrings.CoordinatorServiceRequiredError);
			Task initTask = chart.EnsureInitializedAsync();
			// Initialize runs on the UI thread and only when chart initialization completes
			// successfully. After a fault or cancellation the pane never becomes ready.
			coord.ContinueOnUI(initTask, result.Initialize, TaskContinuationOptions.OnlyOnRanToCompletion);
			return result;
		}

		private static PlotOptionsViewModel CreateViewModelImpl(IServiceProvider services, ChartProxy chart)
		{
			// Each chart type gets its own view model. Any other ChartProxy type throws
			// NotSupportedException, and a null chart reaches chart.GetType() and throws there.
			PriceChartProxy priceChart = chart as PriceChartProxy;
			if (priceChart != null)
			{
				return new PriceChartPlotOptionsViewModel(services, priceChart);
			}
			
			SpreadChartProxy spreadChart = chart as SpreadChartProxy;
			if (spreadChart != null)
			{
				return new SpreadChartPlotOptionsViewModel(services, spreadChart);
			}
			
			YieldCurveChartProxy curveChart = chart as YieldCurveChartProxy;
			if (curveChart != null)
			{
				return new YieldCurvePlotOptionsViewModel(services, curveChart);
			}

			throw new NotSupportedException(string.Format("Unsupported chart type: '{0}'", chart.GetType()));
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PlotOptionsViewModel"/> class
		/// </summary>
		/// <param name="services">The core shell services</param>
		/// <param name="chart"> The model representing the current chart  </param>
		/// <param name="vmFactory"> The view model factory </param>
		/// <exception cref="ArgumentNullException">Thrown when any of the view model parameters are null</exception>
		protected PlotOptionsViewModel(IServiceProvider services, ChartProxy chart, IPlotOptionsViewModelFactory vmFactory)
			: base(services)
		{
			if (chart == null)
			{
				throw new ArgumentNullException("chart");
			}
			if (vmFactory == null)
			{
				throw new ArgumentNullException("vmFactory");
			}
			this._ViewModelFactory = vmFactory;
			
			this._Chart = this.CreateProperty<ChartProxy>(ChartPropertyName, chart);
			this._IsReady = this.CreateProperty(IsReadyPropertyName, false);
			// Plots mirrors the chart's plot proxies, building one PlotViewModel per proxy through
			// the factory. The last argument names the chart property that triggers a refresh.
			this._Plots = this.TransformCollection<PlotProxy, PlotViewModel>(PlotsPropertyName, chart, this.CreatePlotViewModel, ChartProxy.PlotProxiesPropertyName);
			this._CanAddPlot = this.CreateProperty<bool>(PlotOptionsViewModel.CanAddPlotPropertyName, true);

			// The command's can-execute reads CanAddPlot. The handler wired below re-queries it
			// whenever that value changes, so bound buttons enable and disable with it.
			RelayCommand addPlotCmd = new RelayCommand(this.AddPlotAsync, () => CanAddPlot);
			this._AddPlotCommand = this.CreateProperty<ICommand>(AddPlotCommandPropertyName, addPlotCmd);

			this.Title = PlotOptionsResources.PaneTitle;
			this.ImageName = PaneImageName;
			// Without this handler, a button bound to AddPlotCommand would keep a stale enabled
			// state after CanAddPlot changes.
			this._CanAddPlot.ValueChanged += (s, e) => addPlotCmd.RaiseCanExecuteChanged();

			// Update IsEnabled based on the chart's state.
			this.Chart.WeakBind(this, c => c.IsEmpty, isEmpty => IsEnabled = !isEmpty, true);
		}

		/// <summary>
		/// Method that gets called after the model has been loaded and is ready to be accessed
		/// </summary>
		protected virtual void Initialize()
		{
			// Overrides should call the base method so that IsReady is still set.
			this.IsReady = true;
		}

		private PlotViewModel CreatePlotViewModel(PlotProxy plot)
		{
			return this._ViewModelFactory.CreatePlot(this, plot);
		}
		
		public void AddPlotAsync()
		{
			// The plot view model is not created here. It shows up in Plots once the chart's plot
			// collection changes.
			Task<PlotProxy> task = this.Chart.AddPlotAsync("ICS Plot");
			this.Services.GetService<ICoordinator>().ContinueOnUI(task, p =>
			{
				// NOTE: We need to have a three-way model-view communication path to create isolated
				// transactions. We don't quite have it, so we have chosen this cheap way out instead.
				PlotViewModel plotVM = this.Plots.Single(x => x.Model == p);
				// Single throws if the new plot has no view model in Plots, or has more than one,
				// when the continuation runs.
				if (plotVM.CanAddSeries)
				{
					// A freshly added plot opens directly in series-adding mode when it supports
					// adding series.
					plotVM.IsAddingSeries = true;
				}
			}, TaskContinuationOptions.OnlyOnRanToCompletion);
		}
		
		public void DeletePlotAsync(PlotProxy plot)
		{
			if (plot == null)
			{
				throw new ArgumentNullException("plot");
			}
			// The returned task is not observed, so a failed deletion is not reported here.
			this.Chart.DeletePlotAsync(plot);
		}
	}
}
