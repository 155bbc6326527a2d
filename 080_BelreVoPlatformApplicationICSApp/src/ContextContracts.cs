/*
 * Wires up startup and shutdown for one application session and saves its workspace state. The
 * constructor creates separate UI and model service providers and shares them with a shutdown
 * conductor and a startup conductor. It also routes coordinator task failures and startup faults
 * to the shutdown conductor. StartupAsync must finish successfully before Save can run, because it
 * stores the context bag whose engine and UI services Save reads. Dispose unregisters from the
 * fault notifier and shuts down unless the shutdown signal was already raised.
 */
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Application.Threading;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Application.ScriptBuilderApplication;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Application
{
  internal sealed class CommandCenter : IDisposable
  {
    private readonly ShutdownConductor _shutdownConductor;
    private readonly StartupConductor _startupConductor;
    private readonly IScriptBuilderApplication _scriptBuilderApplication;
    private ContextBag _currentContext;
    /// <summary>
    /// Volatile because the shutdown conductor reads it through a delegate. It stays false, so that
    /// delegate reports false, until startup yields an engine.
    /// </summary>
    private volatile bool _isSafeToSave;
    private bool _isDisposed;

    internal CommandCenter(ConstructorParameters ctorParams)
    {
      System.Diagnostics.Contracts.Contract.Requires(ctorParams.Application != null);
      System.Diagnostics.Contracts.Contract.Requires(ctorParams.Window != null);
      System.Diagnostics.Contracts.Contract.Requires(ctorParams.ServicePopulator != null);
      System.Diagnostics.Contracts.Contract.Requires(ctorParams.StartupTimer != null);
      System.Diagnostics.Contracts.Contract.Requires(ctorParams.ChartRefreshAction != null);

      ServiceProvider uiServices = new ServiceProvider();
      ServiceProvider modelServices = new ServiceProvider();
      // The same UI service provider object is handed to the script builder and to both
      // conductors, so all of them share one set of UI services.
      IScriptBuilderApplication scriptBuilderApplication = _scriptBuilderApplication = new ScriptBuilderApplication.ScriptBuilderApplication(uiServices);

      _shutdownConductor = new ShutdownConductor(new ShutdownConductor.ConstructorParameters()
      {
        Application = ctorParams.Application,
        UIServices = uiServices,
        ModelServices = modelServices,
        IsSafeToSaveFunc = () => _isSafeToSave
      });

      Coordinator coordinator = new Coordinator(System.Windows.Threading.Dispatcher.CurrentDispatcher, "");
      // Every failed coordinator task is passed to the shutdown conductor as a critical fault
      // carrying that task's exception.
      coordinator.TaskFailed += (s, e) =>
      {
        _shutdownConductor.SignalCriticalFault(e.Task.Exception);
      };

      _startupConductor = new StartupConductor(new StartupConductor.ConstructorParameters()
      {
        Application = ctorParams.Application,
        Window = ctorParams.Window,
        UIServices = uiServices,
        ModelServices = modelServices,
        Coordinator = coordinator,
        ServicePopulator = ctorParams.ServicePopulator,
        ClosingEventHandler = _shutdownConductor.HandleOnClosingEvent,
        FaultListener = _shutdownConductor,
        ChartRefreshAction = ctorParams.ChartRefreshAction,
        StartupTimer = ctorParams.StartupTimer,
        ShutdownSignal = _shutdownConductor.ShutdownSignal,
        ScriptBuilderApplication = scriptBuilderApplication
      });

      // Registers the shutdown conductor with the startup fault notifier; Dispose removes this
      // registration.
      StartupFaultNotifier.Instance.Register(_shutdownConductor);
    }

    public System.Threading.Tasks.Task<ContextBag> StartupAsync()
    {
      // The continuation runs only when startup completes without fault or cancellation. Otherwise
      // the returned task ends canceled and no context is stored, so Save keeps throwing.
      return _startupConductor.CreateStartupTask()
        .ContinueWith(ant =>
        {
          ICS_Engine engine = ant.Result.Engine;
          // Saving becomes allowed only when startup produced a non-null engine.
          _isSafeToSave = engine != null;
          _currentContext = ant.Result;
          return ant.Result;
        },
        System.Threading.Tasks.TaskContinuationOptions.NotOnFaulted | System.Threading.Tasks.TaskContinuationOptions.NotOnCanceled | System.Threading.Tasks.TaskContinuationOptions.ExecuteSynchronously);
    }

    public void Shutdown()
    {
      _shutdownConductor.Shutdown();
    }

    public bool IsShutdown
    {
      get { return _shutdownConductor.ShutdownSignal.IsCancellationRequested; }
    }

    public struct ConstructorParameters
    {
      public IChartingApplication Application { get; set; }

      public IApplicationWindow Window { get; set; }

      public IServiceProviderPopulator ServicePopulator { get; set; }

      public Core.IStartupTimer StartupTimer { get; set; }

      public Action ChartRefreshAction { get; set; }
    }
    public void Dispose()
    {
      // The flag is set before any work is done, so repeat calls return at once.
      if (_isDisposed)
        return;

      _isDisposed = true;
      StartupFaultNotifier.Instance.Unregister(_shutdownConductor);

      if (!IsShutdown)
        Shutdown();
    }

    public void Save()
    {
      // A shut-down center is rejected first, even if startup had succeeded; only then is a
      // missing context checked.
      if (IsShutdown)
        throw new InvalidOperationException("CommandCenter already shut down.");

      if (_currentContext == null)
        throw new InvalidOperationException("CommandCenter has not yet started up successfully.");

      ServiceProvider uiServices = _currentContext.UIServices;
      // The whole save runs inside one coordinator synchronization scope, which the using block
      // releases even if a step throws.
      using (uiServices.GetServiceOrThrow<ICoordinator>().Synchronize())
      {
        // Tab state is captured first because it writes into the same State service that
        // SaveWorkspaceState persists below.
        SaveChartTabState();
        uiServices.GetService<IChartlistsServices>().SetCurrentSelectedChartlistDocumentToWorkSpace();

        IStateManager stateManager = new StateManager();
        var applicationState = uiServices.GetServiceOrThrow<IChartingApplication>().State;
        // The active symbol is the current chart's last active identifier, or empty text when
        // there is none.
        applicationState["ACTIVESYMBOL"] = _currentContext.Engine.CurrentChart.PrimaryIdentifiersState.ActiveIdentifiers.LastOrDefault() ?? string.Empty;

        // The initial chart document is cleared from State before the workspace state is saved, so
        // the saved state no longer holds it.
        new ControllerStateWrapper(uiServices.GetServiceOrThrow<State>(), uiServices.GetServiceOrThrow<IStaticResourceManager>()).ClearWorkspaceInitialChartDocument();
        stateManager.SaveWorkspaceState(uiServices.GetServiceOrThrow<State>(), applicationState);
        _scriptBuilderApplication.SaveScriptBuilderState(applicationState);
      }
    }

    public System.Threading.Tasks.Task LoadNewStateAsync(ApplicationInterface.IApplicationState newState)
    {
      return _startupConductor.LoadNewSyvarelChart(newState);
    }

    private void SaveChartTabState()
    {
      ServiceProvider uiServices = _currentContext.UIServices;
      ICoordinator coordinator = uiServices.GetServiceOrThrow<ICoordinator>();
      // The caller must hold both model and UI access; Save meets this by calling here inside the
      // coordinator's synchronization scope.
      coordinator.VerifyModelAccess();
      coordinator.VerifyUIAccess();

      IChartTabService chartTabService = uiServices.GetServiceOrThrow<IChartTabService>();
      IChartsServices chartsServices = uiServices.GetServiceOrThrow<IChartsServices>();

      // Working charts of all tabs are removed before the tab state is serialized and the
      // remaining working charts are saved.
      chartTabService.RemoveAndDeleteTabWorkingChart(chartTabService.Tabs);
      string tabState = chartTabService.SerializeTabState(_currentContext.Engine.ChartsManager, chartsServices);
      chartsServices.SaveWorkingCharts();

      // The serialized tab state is stored in the State service through a wrapper that is given an
      // empty resource dictionary.
      new ControllerStateWrapper(uiServices.GetServiceOrThrow<State>(), new Dictionary<string, string>()).TabState = tabState;
    }
  }

  /// <summary>
  /// Holds the engine, coordinator, both service providers and script builder produced by startup.
  /// Each is required to be non-null and is set only in the constructor.
  /// </summary>
  internal class ContextBag
  {
    public ICS_Engine Engine { get; private set; }

    public ICoordinator Coordinator { get; private set; }

    public ServiceProvider UIServices { get; private set; }

    public ServiceProvider ModelServices { get; private set; }

    public IScriptBuilderApplication ScriptBuilderApplication { get; private set; }

    public ContextBag(ICS_Engine engine, ICoordinator coordinator, ServiceProvider uiServices, ServiceProvider modelServices, IScriptBuilderApplication scriptBuilderApplication)
    {
      System.Diagnostics.Contracts.Contract.Requires(engine != null);
      System.Diagnostics.Contracts.Contract.Requires(coordinator != null);
      System.Diagnostics.Contracts.Contract.Requires(uiServices != null);
      System.Diagnostics.Contracts.Contract.Requires(modelServices != null);
      System.Diagnostics.Contracts.Contract.Requires(scriptBuilderApplication != null);

      Engine = engine;
      Coordinator = coordinator;
      UIServices = uiServices;
      ModelServices = modelServices;
      this.ScriptBuilderApplication = scriptBuilderApplication;
    }
  }
}
