using System;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.ChartApplication;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>The view model for the chart info pane</summary>
    internal class ChartsPaneViewModel : PaneViewModel
    {
        /// <summary>The name of the <see cref="CurrentChart"/> property.</summary>
        public const string CurrentChartPropertyName = "CurrentChart";

        /// <summary>The name of the <see cref="CurrentChartlist"/> property.</summary>
        public const string CurrentChartlistPropertyName = "CurrentChartlist";

        /// <summary>The name of the <see cref="RecentlyUsedCharts"/> property.</summary>
        public const string RecentlyUsedChartsPropertyName = "RecentlyUsedCharts";

        /// <summary>The name of the <see cref="UnsavedCharts"/> property.</summary>
        public const string UnsavedChartsPropertyName = "UnsavedCharts";

        /// <summary>Backing member for Current chart observable property</summary>
        private readonly ObservableProperty<CurrentChartViewModel> _currentChart;

        /// <summary>Backing member for Current chartlist observable property</summary>
        private readonly ObservableProperty<CurrentBaseTreeViewModel> _currentChartlist;

        /// <summary>Backing member for Recently used charts observable property</summary>
        private readonly ObservableProperty<RecentlyUsedChartsViewModel> _recentlyUsedCharts;

        /// <summary>Backing member for unsaved charts observable property</summary>
        private readonly ObservableProperty<UnsavedChartCollectionViewModel> _unsavedCharts;

        /// <summary>Chartlist engine proxy, to be used as cache</summary>
        private readonly ChartlistEngineProxy _chartlistEngine;

        /// <summary>Initializes a new instance of the <see cref="ChartsPaneViewModel"/> class.</summary>
        /// <param name="services">Dependency Injecting Ioc container</param>
        /// <param name="clEngineProxy">Chartlist engine proxy needed for the true all chartlist</param>
        /// <param name="engineProxy">Technical engine proxy</param>
        public ChartsPaneViewModel(IServiceProvider services, ChartlistEngineProxy clEngineProxy, EngineProxy engineProxy)
            : base(services)
        {
            // The engine proxy is stored and used after initialization, so a null would only fail
            // later in a UI continuation.
            if (clEngineProxy == null)
            {
                throw new ArgumentNullException("clEngineProxy");
            }

            Title = ChartsResources.ChartPaneTitle;
            ImageName = @"SvgIcons/chart.svg";

            // assign ctor params
            _chartlistEngine = clEngineProxy;

            // create observable chart item promise which gets the current chart.
            _currentChart = CreateProperty<CurrentChartViewModel>(CurrentChartPropertyName, new CurrentChartViewModel(Services, clEngineProxy, engineProxy));

            // later, when available, we'll populate the currentchartlistresult observable chart item result.
            _currentChartlist = CreateProperty<CurrentBaseTreeViewModel>(CurrentChartlistPropertyName);


            // create recently used charts via chartlist engine proxy.
            this._recentlyUsedCharts = this.CreateProperty<RecentlyUsedChartsViewModel>(RecentlyUsedChartsPropertyName, new RecentlyUsedChartsViewModel(services, clEngineProxy));

            // Create Unsaved charts
            this._unsavedCharts = this.CreateProperty<UnsavedChartCollectionViewModel>(UnsavedChartsPropertyName, new UnsavedChartCollectionViewModel(services));

            // when chartlist engine has been initialized, do some procssing to get the right viewmodel (all charts, or chartlist) for current chartlist
            this.Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(clEngineProxy.EnsureInitializedAsync(), this.OnChartlistEngineProxyInitialized, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>Once chartlist engine proxy has been initialized, set up binding for active chartlist and instance the correct current chartlist right away</summary>
        private void OnChartlistEngineProxyInitialized()
        {
            // Now that we know we have initialized, set up the binding to active chartlist.
            // Binding should auto-unbind when pane is closed.
            this._chartlistEngine.WeakBind(this, m => m.ActiveChartlist, this.ComputeCurrentChartlistViewModel, initialize: true);
        }

        /// <summary>When active chartlist is set, instance the current chartlist observable chart item.</summary>
        /// <param name="chartlistDocument">Chartlist document instance</param>
        private void ComputeCurrentChartlistViewModel(ChartlistDocument chartlistDocument)
        {
            // The binding must never pass null; "no chartlist" arrives as the
            // ChartlistDocument.Empty instance.
            Contract.Requires(chartlistDocument != null);

            // The object casts force a reference comparison with the Empty instance, bypassing any
            // overloaded equality. Only that instance selects the all-charts folder tree.
            if ((object)chartlistDocument == (object)ChartlistDocument.Empty)
            {
                this._currentChartlist.Value = new CurrentAllChartsTreeViewModel(this.Services, this._chartlistEngine.ChartsMgr, this._chartlistEngine.FileSystemContent);
            }
            else
            {
                // Every other document is shown as its own chartlist tree.
                this._currentChartlist.Value = new CurrentChartlistTreeViewModel(this.Services, this._chartlistEngine.ChartsMgr, chartlistDocument);
            }
        }

        public CurrentChartViewModel CurrentChart => this._currentChart.Value;

        /// <summary>
        /// Null until the engine proxy finishes initializing.
        /// </summary>
        public CurrentBaseTreeViewModel CurrentChartlist => this._currentChartlist.Value;

        public RecentlyUsedChartsViewModel RecentlyUsedCharts => this._recentlyUsedCharts.Value;

        public UnsavedChartCollectionViewModel UnsavedCharts => this._unsavedCharts.Value;
    }
}
