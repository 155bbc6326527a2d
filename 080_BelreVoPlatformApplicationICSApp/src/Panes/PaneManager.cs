namespace BelreVo.Platform.Application.ICS.Application.Panes
{
    using ChartApplication;
    using System.ComponentModel.Composition;
    using Core;
    using System.Diagnostics.Contracts;
    using Messages;
    using Model;
    using Model.Proxies;
    using Panes.ChartsPane;
    using PlotOptions;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;

    /// <summary>
    /// Default <see cref="IPaneManager"/> implementation.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(IPaneManager))]
    public class PaneManager : IPaneManager
    {
        private readonly PaneCollection _panes;
        /// <summary>
        /// Source of truth for pane identity; the public pane collection is a projection of this
        /// list and follows its changes.
        /// </summary>
        private readonly BulkObservableCollection<PaneInfo> _internalPanes;
        private IServiceProvider _services;
        private EngineProxy _engine;
        private ChartlistEngineProxy _chartlistEngine;

        // We need to save this so that we can show the pane when creating it.
        private PaneInfo _chartsPane;

        /// <summary>
        /// Gets the services.
        /// </summary>
        protected IServiceProvider Services
        {
            get { return _services; }
        }

        /// <summary>
        /// Gets the engine.
        /// </summary>
        protected EngineProxy Engine
        {
            get { return _engine; }
        }

        /// <summary>
        /// Gets the chartlist engine.
        /// </summary>
        protected ChartlistEngineProxy ChartlistEngine
        {
            get { return _chartlistEngine; }
        }

        /// <summary>
        /// Gets a collection of panes.
        /// </summary>
        public PaneCollection Panes
        {
            get
            {
                var result = _panes;

                Contract.Ensures(result != null);

                return result;
            }
        }

        /// <summary>
        /// Gets the internal collection of panes including id.
        /// </summary>
        protected BulkObservableCollection<PaneInfo> InternalPanes
        {
            get
            {
                return _internalPanes;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is loaded.
        /// </summary>
        public bool IsLoaded { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="PaneManager" /> class.
        /// </summary>
        public PaneManager()
        {
            _internalPanes = new BulkObservableCollection<PaneInfo>();
            // The projection maps each pane info to its view model, so resetting the internal list
            // updates the public collection too.
            _panes = new PaneCollection(_internalPanes.Bind((PaneInfo pi) => pi.Pane));
        }

        /// <summary>
        /// Loads the overall system.
        /// </summary>
        public void Load(IServiceProvider services, EngineProxy engine, ChartlistEngineProxy chartlistEngine)
        {
            Contract.Requires(!IsLoaded);
            Contract.Requires(services != null);
            Contract.Requires(engine != null);
            Contract.Requires(chartlistEngine != null);
            Contract.Ensures(IsLoaded);

            _services = services;
            _engine = engine;
            _chartlistEngine = chartlistEngine;

            // Set before the message registration so a show-pane message handled during
            // registration passes the loaded precondition.
            IsLoaded = true;

            // Any component can open a pane by sending its string id; unknown ids are ignored by
            // ShowPane.
            services.GetServiceOrThrow<GalaSoft.MvvmLight.Messaging.IMessenger>()
                .Register<ShowPaneMessage>(this, m => ShowPane(m.PaneId));

            // Watch for when we should update the corresponding model when panes are opened/closed.
            _panes.RegisterItemPropertyChangedHandler("IsOpen", OnPaneIsOpened);
        }

        /// <summary>
        /// Updates the corresponding model when a pane is opened.
        /// </summary>
        private void OnPaneIsOpened(object sender, PropertyChangedEventArgs args)
        {
            // Stores the first open pane in list order, or an empty string when all panes are
            // closed, so closing every pane clears the saved id.
            var openedPaneId = _internalPanes.Where(pi => pi.Pane.IsOpen).Select(pi => pi.Id).FirstOrDefault() ?? String.Empty;
            new ControllerStateWrapper(_services.GetServiceOrThrow<State>(), new Dictionary<string, string>()).OpenedLeftHandPaneId = openedPaneId;
        }

        /// <summary>
        /// Opens the identified pane.
        /// </summary>
        public void ShowPane(string paneId)
        {
            Contract.Requires(IsLoaded);

            // Ids are compared exactly; a null, empty or unmatched id finds nothing and leaves
            // every pane as it was.
            var paneInfo = InternalPanes.FirstOrDefault(pi => pi.Id == paneId);
            if (paneInfo != null)
            {
                paneInfo.Pane.IsOpen = true;
            }
        }

        /// <summary>
        /// Creates the panes.
        /// </summary>
        public void CreatePanes(ChartProxy chart)
        {
            Contract.Requires(IsLoaded);
            Contract.Requires(chart != null);

            // Snapshot taken before the reset, because Reset replaces the contents that the old
            // open state must be read from.
            var oldPanes = InternalPanes.ToArray();
            var oldPaneViewModels = oldPanes.Select(pi => pi.Pane).ToArray();
            var newPanes = GetPanes(chart);
            var newPaneViewModels = newPanes.Select(pi => pi.Pane);

            // The new panes must be in place before ShowPane runs, since ShowPane looks ids up in
            // the current list.
            InternalPanes.Reset(newPanes);

            // Try to open a pane if one was open in the old list.
            var previouslyOpenedPaneInfo = oldPanes.FirstOrDefault(pi => pi.Pane.IsOpen);
            if (previouslyOpenedPaneInfo != null)
            {
                ShowPane(previouslyOpenedPaneInfo.Id);
            }
            else
            {
                // Open the pane that was last saved as opened.
                var wrapper = new ControllerStateWrapper(_services.GetServiceOrThrow<State>(), new Dictionary<string, string>());
                ShowPane(wrapper.OpenedLeftHandPaneId);
            }

            // Dispose of any old pane view models that are not in the new collection.
            var deletedPanes = oldPaneViewModels.Except(newPaneViewModels);

            // Disposal runs after reset and reopening so no disposed view model is still in the
            // visible list.
            foreach (var deletedPane in deletedPanes)
            {
                DisposePane(deletedPane);
            }
        }

        /// <summary>
        /// Gets the pane collection.
        /// </summary>
        protected virtual IEnumerable<PaneInfo> GetPanes(ChartProxy chart)
        {
            // The order here is the display order and the order OnPaneIsOpened searches when
            // picking the saved open pane.
            return new[]
            {
                GetChartsPane(chart),
                GetPlotOptionsPane(chart),
                GetDrawingPane(chart),
                GetChartLabelsPane(chart)
            };
        }

        /// <summary>
        /// Disposes of the provided pane.
        /// </summary>
        protected void DisposePane(PaneViewModel pane)
        {
            // Panes that don't implement IDisposable are simply dropped.
            if (pane is IDisposable)
            {
                ((IDisposable)pane).Dispose();
            }
        }

        /// <summary>
        /// Gets the charts pane.
        /// </summary>
        protected virtual PaneInfo GetChartsPane(ChartProxy chart)
        {
            if (_chartsPane == null)
            {
                // Created on first use only; later calls ignore the chart argument, so this pane
                // must follow chart changes through the engines it holds.
                _chartsPane = new PaneInfo("Pane.Charts", new ChartsPaneViewModel(Services, ChartlistEngine, Engine));
            }

            return _chartsPane;
        }

        /// <summary>
        /// Gets the plot options pane.
        /// </summary>
        protected virtual PaneInfo GetPlotOptionsPane(ChartProxy chart)
        {
            return new PaneInfo("Pane.PlotOptions", PlotOptionsViewModel.CreateViewModel(Services, chart));
        }

        /// <summary>
        /// Gets the drawing pane.
        /// </summary>
        protected virtual PaneInfo GetDrawingPane(ChartProxy chart)
        {
            return new PaneInfo("Pane.Drawing", new Drawing.DrawingToolboxViewModel(Services, chart, true));
        }

        /// <summary>
        /// Gets the chart labels pane.
        /// </summary>
        protected virtual PaneInfo GetChartLabelsPane(ChartProxy chart)
        {
            // Takes the engine rather than the chart; the view model reads the engine's current
            // chart when it is constructed.
            return new PaneInfo("Pane.ChartLabels", new ChartLabels.ChartLabelsPaneViewModel(Engine, Services));
        }

        /// <summary>
        /// Contains information about a pane.
        /// </summary>
        protected class PaneInfo
        {
            private readonly string _id;
            private readonly PaneViewModel _pane;

            /// <summary>
            /// Gets the identifier of the pane.
            /// </summary>
            public string Id
            {
                get { return _id; }
            }

            /// <summary>
            /// Gets the pane view model.
            /// </summary>
            public PaneViewModel Pane
            {
                get { return _pane; }
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="PaneInfo"/> class.
            /// </summary>
            public PaneInfo(string id, PaneViewModel pane)
            {
                _id = id;
                _pane = pane;
            }
        }
    }
}
