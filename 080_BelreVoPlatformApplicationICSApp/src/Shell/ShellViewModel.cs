/*
 * Top-level view model that switches among the chart, chartlist editor and batch job views through
 * Mode. It starts unloaded with both show commands disabled. Load stores the services and engines,
 * creates the chart application, sets IsLoaded, resolves IViewFactory and re-raises
 * CanExecuteChanged. The chartlist editor is created on its first show and then reused. Each
 * MonitorBatchJob call creates a monitor that returns to the mode it was opened from. Dispose
 * disposes the chart application and chartlist editor if they exist.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.ChartApplication;
using BelreVo.Platform.Application.ICS.Application.ChartlistEditor;
using BelreVo.Platform.Application.ICS.Application.BatchJobApplication;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.Shell
{
    public class ShellViewModel : ObservableBase, IDisposable
    {
        private ApplicationMode _mode;
        private ChartApplicationViewModel _chartApplication;
        private ChartlistEditorViewModel _chartlistEditorApplication;
        private BatchJobMonitorViewModel _batchJobApplication;

        private IServiceProvider _services;
        private EngineProxy _engine;
        private ChartlistEngineProxy _chartlistEngine;

        /// <summary>
        /// Gates CanExecute of both show commands and is the precondition of the Show and Monitor
        /// methods.
        /// </summary>
        public bool IsLoaded
        {
            get { return _isLoaded; }
            private set { SetProperty(ref _isLoaded, value, () => IsLoaded); }
        }
        private bool _isLoaded;

        public ApplicationMode Mode
        {
            get { return _mode; }
            private set { SetProperty(ref _mode, value, () => Mode); }
        }

        public ChartApplicationViewModel ChartApplication
        {
            get { return _chartApplication; }
            private set { SetProperty(ref _chartApplication, value, () => ChartApplication); }
        }

        public ChartlistEditorViewModel ChartlistEditorApplication
        {
            get { return _chartlistEditorApplication; }
            private set
            {
                SetProperty(ref _chartlistEditorApplication, value, () => ChartlistEditorApplication);
            }
        }

        public BatchJobMonitorViewModel BatchJobApplication
        {
            get { return _batchJobApplication; }
            private set { SetProperty(ref _batchJobApplication, value, () => BatchJobApplication); }
        }

        public ICommand ShowChartApplicationCommand
        {
            get { return _showChartApplicationCommand; }
        }
        private readonly RelayCommand _showChartApplicationCommand;

        public ICommand ShowChartlistEditorApplicationCommand
        {
            get { return _showChartlistEditorApplicationCommand; }
        }
        private readonly RelayCommand _showChartlistEditorApplicationCommand;

        public IViewFactory ViewFactory
        {
            get { return _viewFactory; }
            private set { SetProperty(ref _viewFactory, value, () => ViewFactory); }
        }
        private IViewFactory _viewFactory;

        public ShellViewModel()
        {
            // CanExecute reads IsLoaded each time it is queried, so both commands stay disabled
            // until Load has run and re-raised CanExecuteChanged.
            _showChartApplicationCommand = new RelayCommand(ShowChartApplication, () => IsLoaded);
            _showChartlistEditorApplicationCommand
                = new RelayCommand(ShowChartListEditorApplication, () => IsLoaded);
        }

        /// <summary>
        /// May be called only once, while not yet loaded, with non-null services and engines.
        /// </summary>
        public void Load( IServiceProvider services
                        , EngineProxy engine
                        , ChartlistEngineProxy chartlistEngine)
        {
            Contract.Requires(!IsLoaded);
            Contract.Requires(services != null);
            Contract.Requires(engine != null);
            Contract.Requires(chartlistEngine != null);

            _services = services;
            _engine = engine;
            _chartlistEngine = chartlistEngine;

            ChartApplication = new ChartApplicationViewModel(services, engine, chartlistEngine);

            // Set before ViewFactory is resolved. If GetServiceOrThrow throws, the shell is
            // already marked loaded but has no view factory, and the commands have not been
            // re-raised.
            IsLoaded = true;

            ViewFactory = _services.GetServiceOrThrow<IViewFactory>();

            // Tells bound controls to query CanExecute again, now that IsLoaded has changed to
            // true.
            _showChartApplicationCommand.RaiseCanExecuteChanged();
            _showChartlistEditorApplicationCommand.RaiseCanExecuteChanged();

            Contract.Ensures(IsLoaded);
        }

        public void ShowChartApplication()
        {
            Contract.Requires(IsLoaded);
            Mode = ApplicationMode.Chart;
        }

        /// <summary>
        /// The editor view model is created once, on the first call, and the same instance is shown
        /// on every later call.
        /// </summary>
        public void ShowChartListEditorApplication()
        {
            Contract.Requires(IsLoaded);

            if (ChartlistEditorApplication == null)
            {
                ChartlistEditorApplication = new ChartlistEditorViewModel(_services, _chartlistEngine);
            }
            Mode = ApplicationMode.ChartlistEditor;
        }

        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "System.IServiceProvider.GetService(System.Type)",
            Justification = "Contract guarantees _services != null")]
        public void MonitorBatchJob(int jobId)
        {
            Contract.Requires(IsLoaded);

            // Chooses where the monitor returns to. For example, when called while Mode is
            // ChartlistEditor, the monitor gets ShowChartlistEditorApplicationCommand, so going
            // back reopens the editor. When called while already in BatchJob mode, this throws.
            ICommand returnToChartCommand;
            switch (Mode)
            {
                case ApplicationMode.Chart:
                    returnToChartCommand = ShowChartApplicationCommand;
                    break;
                case ApplicationMode.ChartlistEditor:
                    returnToChartCommand = ShowChartlistEditorApplicationCommand;
                    break;
                default:
                    throw new InvalidOperationException("A batch job can only be monitored from the chart or chartlist editor mode");
            }
            // Each call creates a new monitor in place of the previous one.
            BatchJobApplication = new BatchJobMonitorViewModel( _services
                                                              , returnToChartCommand
                                                              , jobId);
            Mode = ApplicationMode.BatchJob;
        }

        /// <summary>
        /// Disposes only the chart application and chartlist editor, and only if created. Before
        /// Load this does nothing. BatchJobApplication and the engines are left as they are.
        /// </summary>
        public void Dispose()
        {
            if (ChartApplication != null)
            {
                ChartApplication.Dispose();
            }

            if (ChartlistEditorApplication != null)
            {
                ChartlistEditorApplication.Dispose();
            }
        }
    }
}
