using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Interfaces;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.SYVAREL;
using log4net;
using BelreVo.Platform.ApplicationInterface;
using ApplicationClosingEventArgs = BelreVo.Platform.ApplicationInterface.ClosingEventArgs;
using SaveOperationResult = BelreVo.Platform.Application.ICS.Application.Services.SaveOperationResult;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// A class that can shut down the application
    /// </summary>
    internal class ShutdownConductor : IFaultListener
    {
        public struct ConstructorParameters
        {
            public IChartingApplication Application { get; set; }

            public ServiceProvider UIServices { get; set; }

            public ServiceProvider ModelServices { get; set; }

            public Func<bool> IsSafeToSaveFunc { get; set; }
        }

        #region Private Instance Fields
        private static readonly ILog Log = LogManager.GetLogger(typeof(ShutdownConductor));

        private readonly CancellationTokenSource _shutdownSignal;

        private readonly ServiceProvider _uiServiceProvider;
        private readonly ServiceProvider _modelServiceProvider;
        private readonly IChartingApplication _application;

        private readonly Func<bool> _isSafeToSave;

        // Shutdown must occur exactly once.
        private int _hasShutdown;
        private const int True = 1;
        private const int False = 0;

        // only one startup failure dialog should show. 
        private int _hasShownFailureDialog;

        // Use this field instead of IsFaultState when there is risk that the shared data model is in a faulted state.
        // e.g. into OnClosing we cannot perform certain operations because data model may be corrupted.
        // See INT-20741 for an example.
        private volatile bool _hasFaulted;
        #endregion


        public ShutdownConductor(ConstructorParameters ctorParams)
        {
            Contract.Requires(ctorParams.Application != null, "ctorParams.Application != null");
            Contract.Requires(ctorParams.UIServices != null, "ctorParams.UIServices != null");
            Contract.Requires(ctorParams.ModelServices != null, "ctorParams.ModelServices != null");
            Contract.Requires(ctorParams.IsSafeToSaveFunc != null, "ctorParams.IsSafeToSaveFunc != null");

            this._application = ctorParams.Application;
            this._uiServiceProvider = ctorParams.UIServices;
            this._modelServiceProvider = ctorParams.ModelServices;
            this._isSafeToSave = ctorParams.IsSafeToSaveFunc;

            _shutdownSignal = new CancellationTokenSource();
        }

        #region Public Instance Methods

        /// <summary>
        /// Attempt to stop / free all resources
        /// </summary>
        /// 
        public void Shutdown()
        {
            Coordinator.VerifyUIAccess();

            // The compare-exchange lets only the first caller run the teardown; later calls return
            // at once, so resources are never disposed twice.
            if (Interlocked.CompareExchange(ref _hasShutdown, True, False) == False)
            {
                // Cancel the signal first so work that watches ShutdownSignal stops before its
                // services are cancelled and disposed.
                _shutdownSignal.Cancel();
                UnhookEvents();
                CancelServices();
                DisposeOfAllResources();
            }
        }

        /// <summary>
        /// A built in implementation that is synchronous because the main application
        /// can take in no other work items after a fault occurrs.
        /// </summary>
        /// <param name="e">Fatal exception</param>
        public void SignalCriticalFault(Exception e)
        {
            Contract.Requires(e != null, "ex != null");

            // Only these two exception types count as known startup failures; anything else is
            // treated as an unknown fatal fault.
            Predicate<Exception> matcher = exception =>
                exception is StaticResourceManagerException ||
                exception is SyvarelException;

            Exception exceptionOfFocus = e.GetInnerMostException(matcher);

            if (exceptionOfFocus != null)
            {
                try
                {
                    // An SyvarelException shows a dialog each time it is signalled and leaves the
                    // application open, so it neither sets the fault flag nor uses the once-only
                    // guard.
                    if (exceptionOfFocus is SyvarelException)
                    {
                        Coordinator.ScheduleOnUI(
                            () => HandleStartupException(exceptionOfFocus.InnerException ?? exceptionOfFocus,
                                closeApplication: false));
                    }
                    // The fault dialog should exactly once.
                    else if (Interlocked.CompareExchange(ref _hasShownFailureDialog, True, False) == False)
                    {
                        // Set before the dialog is scheduled so a closing event raised meanwhile
                        // skips the save prompt and does not touch a possibly faulted data model.
                        _hasFaulted = true;

                        Coordinator.ScheduleOnUI(
                            () => HandleStartupException(exceptionOfFocus.InnerException ?? exceptionOfFocus,
                                closeApplication: true));
                    }
                }
                catch (Exception exception)
                {
                    // WPF logging should have coverage at this point.
                    Log.Error(exception);
                }
            }
            else
            {
                // WPF Logging does not cover this.
                Log.Error("An unknown and fatal exception has occurred during startup.", e);

                // No known startup failure was found, so the process is brought down instead of
                // continuing in an unknown state.
                e.CrashOnNewThread();
            }
        }

        #endregion

        /// <summary>
        /// Handle the closing event of WorkstationShell
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void HandleOnClosingEvent(object sender, ApplicationClosingEventArgs args)
        {
            // When saving is not safe the close goes ahead without a prompt and without
            // cancelling.
            if (!_isSafeToSave())
            {
                return;
            }

            // At this point, if we have thrown an exception in the shared data model then it may be faulted. Do not
            // operate on it at this point. See INT-20741 for an example.
            if (_hasFaulted)
            {
                return;
            }

            // Only reached when the data model is not faulted, since building this wrapper reads
            // the shared state.
            var controllerState = new ControllerStateWrapper(
                         _uiServiceProvider.GetServiceOrThrow<State>(), _uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>());

            if (!controllerState.PromptToSave)
            {
                return;
            }

            var saveResult = _uiServiceProvider.GetServiceOrThrow<IChartsServices>().SaveAllDirtyDocuments();

            if (saveResult == SaveOperationResult.Canceled)
            {
                // Setting Cancel keeps the application open when the user cancels the save prompt.
                args.Cancel = true;
            }
            else if (saveResult == SaveOperationResult.Saved)
            {
                // Marks the application dirty after a successful save of all dirty charts.
                _application.ApplicationDirty = true;
            }
            else if (saveResult == SaveOperationResult.NotSaved ||
                     saveResult == SaveOperationResult.NotRequired)
            {
                // Don't save, and don't cancel closing event;
            }
            else
            {
                // Any save result beyond the four handled here is rejected rather than silently
                // allowing the close.
                throw new NotSupportedException("Unsupported save result: " + saveResult);
            }
        }

        #region Public Instance Properties

        /// <summary>
        /// CancellationToken that is signaled when shutdown.
        /// </summary>
        public CancellationToken ShutdownSignal { get { return _shutdownSignal.Token; } }

        /// <summary>
        /// Has shutdown signaled?
        /// </summary>
        public bool IsShutdown { get { return _shutdownSignal.IsCancellationRequested; } }
        #endregion


        #region Private Instance Methods
        private void UnhookEvents()
        {
            _application.DisableListeningToEvents();
        }

        private IEnumerable<Object> GetCancellableServices()
        {
            return GetAllInitializedServices().OfType<ICancellable>();
        }

        private IEnumerable<Object> GetAllInitializedServices()
        {
            // Union removes services registered in both providers, and ToList takes a snapshot so
            // later disposal does not change the sequence being walked.
            return _uiServiceProvider.ServicesThatAreInitialized.Union(_modelServiceProvider.ServicesThatAreInitialized).ToList();
        }

        private void CancelServices()
        {
            // Cancel Tasks for loader to minimize time spent on shutdown
            foreach (object service in GetCancellableServices())
            {
                ((ICancellable)service).Cancel();
            }
        }

        /// <summary>
        /// A method that attempts to safely dispose of all items in the service provider.
        /// Must be called from the UI thread.
        /// </summary>
        private void DisposeOfAllResources()
        {
            // The shell view model is disposed first, before the services it may still depend on.
            if (_application != null && _application.ShellViewModel != null)
            {
                _application.ShellViewModel.Dispose();
            }

            if (_modelServiceProvider == null)
            {
                return;
            }

            // The data fetcher and the coordinator are disposed explicitly in this order and
            // excluded from the general sweep below, so neither is disposed twice.
            DataFetcher dataFetcher = _modelServiceProvider.GetService<DataFetcher>();
            if (dataFetcher != null)
            {
                dataFetcher.Dispose();
            }

            // The coordinator is only disposed if its implementation is IDisposable.
            IDisposable coordinator = _modelServiceProvider.GetService<ICoordinator>() as IDisposable;
            if (coordinator != null)
            {
                coordinator.Dispose();
            }

            // Throws if the formula metadata cache is not registered; that cache is kept out of
            // the sweep below, so it is not disposed here.
            var formulaMetadataCache = _modelServiceProvider.GetServiceOrThrow<GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>>();

            // Dispose of all disposable objects left: CacheManagers, Queue
            IEnumerable<IDisposable> disposables =
                GetAllInitializedServices().Select(n => new Tuple<Object, IDisposable>(n, n as IDisposable)).Where(
                    a =>
                    a.Item2 != null &&
                    a.Item2 != formulaMetadataCache &&
                    a.Item2 != dataFetcher &&
                    a.Item2 != _application &&
                    a.Item2 != coordinator)
                        .Select(a => a.Item2);

            // Disposes every remaining initialized service except the ones excluded above and the
            // application itself.
            foreach (IDisposable directory in disposables)
            {
                directory.Dispose();
            }
        }

        private void HandleStartupException(Exception e, bool closeApplication)
        {
            // Must run on the UI thread because it shows a modal message box and may close the
            // application.
            Coordinator.VerifyUIAccess();

            Log.Error(e);

            // The format string takes the three line breaks first and the exception message last.
            _uiServiceProvider.GetServiceOrThrow<IDialogServices>().LaunchMessageBox(String.Format(IcsApplicationStrings.StartupExceptionMessageFormat,
                Environment.NewLine,
                Environment.NewLine, 
                Environment.NewLine, e.Message),
                MessageBoxButton.OK,
                MessageBoxImage.Error);

            if (closeApplication)
            {
                _application.Close();
            }
        }
        #endregion

        #region Private Instance Properties

        /// <summary>
        /// Looked up from the UI provider on every access; throws if no coordinator is registered.
        /// </summary>
        private ICoordinator Coordinator { get { return _uiServiceProvider.GetServiceOrThrow<ICoordinator>(); } }
        #endregion
    }
}
