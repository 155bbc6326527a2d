using System;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Printing;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Application.BatchJobApplication;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Interfaces;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.Exporting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.StartupTimingManager;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Printing;
using log4net;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// Class that performs Chartlist Batching
    /// </summary>
    internal sealed class BatchingServices : IDisposable, IBatchingServices, ICancellable
    {
        private readonly Action<BatchJobMessage> _sendMessageAction;
        private readonly CancellationToken _token;
        private readonly TokenTimer _timer;

        /// <summary>
        /// Default logger; Should not be a dependency.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof (BatchingServices));

        /// <summary>
        /// Starts set so Cancel() returns at once when no job has ever run; each job start resets
        /// it and CompleteTask sets it again.
        /// </summary>
        private readonly ManualResetEventSlim _isFullyCancelled = new ManualResetEventSlim(initialState: true);

        /// <summary>
        /// Chained with the Dispose pattern
        /// </summary>
        private bool IsDisposed { get; set; }

        /// <summary>
        /// The app's service provider.
        /// </summary>
        private ServiceProvider Services { get; set; }

        /// <summary>
        /// Post-incremented at each job start, so the first job gets id 0 and each later job the
        /// next integer; ids are never reused within one instance.
        /// </summary>
        private int JobCount { get; set; }

        #region Services

        private ICoordinator Coordinator
        {
            get
            {
                return Services.GetServiceOrThrow<ICoordinator>();
            }
        }
        #endregion Services
        
        /// <summary>
        /// This method serves as a single entry point to send batch job messages to the ViewModel Messenger system.
        /// </summary>
        private void SendBatchJobMessage(BatchJobMessage msg)
        {
            Contract.Requires(msg != null);
            // Once the token is cancelled no further init, progress or completion messages reach
            // the sender, though the returned task is still completed through CompleteTask.
            if (_token.IsCancellationRequested)
                return;

            _sendMessageAction(msg);
        }

        public BatchingServices(ServiceProvider services, Action<BatchJobMessage> sendMsgAction, CancellationToken token)
        {
            if (services == null) throw new System.ArgumentNullException("services");
            if (sendMsgAction == null) throw new System.ArgumentNullException("sendMsgAction");

            Services = services;
            _sendMessageAction = sendMsgAction;
            _timer = new TokenTimer(new TokenTimerDatabase("IC - " + AssemblyInfo.Version + " - Batching"), StartupTimingManager.Instance.GetNewInstanceId(), StartupTimingManager.Instance.GetCurrentSessionGuid());
            _timer.TagThread(ThreadTag.AgnosticThread);
            _token = token;
        }

        private void PrintTimer(IDisposable timerSnapshot)
        {
            // We have to do this manually, as the using statement is hidden away in a worker thread.
            timerSnapshot.Dispose();

            StartupTimingManager.Instance.PrintToStartupLog(_timer, TimingMode.ServiceCalls, string.Format("{0}.{1}", _timer.Name, _timer.InstanceId), PrintFlags.None);
        }

        /// <summary>
        /// Create a PrintJob and begin printing charts based on the specified jobInfo.  Returns immediately.
        /// The GetTask() method of the returned object can be awaited to wait for job complete.
        /// The GetTask() object can also be polled periodically until completed.
        /// If the task is null, the job failed to initialize and Exception info will be available in the ExceptionDispatchInfo. 
        /// Re-throw the Exception with ExceptionDispatchInfo.Throw().
        /// </summary>
        /// <param name="jobInfo">Print options</param>
        /// <param name="currentChart">the current chart document; used in cases of batching that have no charts to process (System-variable-only print)</param>
        public AsyncBatchJobInfo PrintJobAsync(PrintJobInfo jobInfo, ChartDocument currentChart)
        {
            // The snapshot scope stays open until the job task finishes; the continuation below
            // closes it and prints the total.
            IDisposable timerSnapshot = _timer.CreateSnapshotScopeGuard("Print Job");
            var printTcs = new TaskCompletionSource<object>();
            // Attached before any argument check, so a null jobInfo throws while this task never
            // completes and the snapshot is never printed.
            printTcs.Task.ContinueWith(antecedentTask => PrintTimer(timerSnapshot));

            if (jobInfo == null) throw new ArgumentNullException("jobInfo");

            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "PrintExport", () => new
            {
                type = "Print",
                chartsPerPage = jobInfo.BatchOptions.PageLayout.ChartsPerPage,
                groupBy = jobInfo.BatchOptions.PageLayout.GroupBy.ToString(),
                layout = jobInfo.BatchOptions.PageLayout.Layout.ToString(),
                orientation = jobInfo.BatchOptions.PageLayout.PageOrientation.ToString(),
                styleset = jobInfo.BatchOptions.StylesetGuiPathInfo.ToString(),
                tickers = jobInfo.BatchOptions.Tickers.Count(),
                chartGuiFilePaths = jobInfo.ChartGuiFilePaths.Count(),
                chartlistGuiFilePath = jobInfo.ChartlistGuiFilePath.ToString(),
                titleHeadingsPresent = jobInfo.BatchOptions.PageTitle.Headings.Any(),
                pageHeadingsPresent = jobInfo.BatchOptions.PageHeader.Headings.Any(),
                footerHeadingsPresent = jobInfo.BatchOptions.PageFooter.Headings.Any()
            });

            var coordinator = Services.GetService<ICoordinator>();
            if (coordinator == null) throw new InvalidOperationException(IcsApplicationStrings.CoordinatorServiceRequiredError);

            // Marks a job as in flight, so a Cancel() call from now on blocks until CompleteTask
            // runs for some job.
            _isFullyCancelled.Reset();

            // Worked out before the queue is re-created, so the IPP message can still be chosen
            // when preparing the queue fails.
            bool isPrinterConnectedViaIpp = IsPrintQueueConnectedViaInternetPrintingProtocol(jobInfo.Printer);

            // get a version of print queue associated with the UI thread
            Task<PrintQueue> printQueueTask = PreparePrintQueueForBatchJobAsync(jobInfo.Printer);

            // pass execution over to the job worker thread
            int jobId = JobCount++;
            // Runs once the prepared queue task finishes; the preparer yields null rather than
            // throwing on a connection or settings failure, and that null is handled below.
            coordinator.ContinueOnUI(printQueueTask, printQueue =>
            {
                // notify  that we are initializing
                SendBatchJobMessage(BatchJobMessage.CreateInitMessage(BatchJobType.Print, jobId));

                // bail if we were unable to get a proper version of the print queue
                if (printQueue == null)
                {
                    // notify from a worker thread and touch the TaskCompletionSource here instead of the completed handler.
                    var completedArgs = new PrintCompletedEventArgs(new ApplicationException(
                        isPrinterConnectedViaIpp
                            ? "Interactive Charting is unable to print to the selected network printer.\n\nIPP printing is not currently supported.\n\nPlease contact your local IT or BelreVo Support for assistance."
                            : "Failed to prepare print queue."), cancelled: false);

                    // Completion is reported here directly because no PrintJobManager exists whose
                    // PrintCompleted handler could do it.
                    SendBatchJobMessage(BatchJobMessage.CreateCompletedMessage(BatchJobType.Print, jobId, completedArgs));
                    CompleteTask(printTcs, completedArgs);
                    return;
                }

                // print to the version of the print queue prepared for this job
                BatchingServiceChartUpdater chartUpdater = null;
                try
                {
                jobInfo.Printer = printQueue;

                // A different version of the batching components that use a private instance of chart.
                var spooler = new BitmapChartSpooler(Services);
                // The updater is disposed on every path that completes the task: in the completed
                // handler, in the failed-to-start branch and when setting up the job throws.
                chartUpdater = new BatchingServiceChartUpdater(Services, jobInfo, currentChart);

                var printJob = new PrintJobManager(jobInfo, spooler, chartUpdater, _token);

                printJob.PrintProgressChanged += (sender, e) => SendBatchJobMessage(BatchJobMessage.CreateProgressMessage(BatchJobType.Print, jobId, e));
                printJob.PrintCompleted += (sender, e) =>
                {
                    // Errors are logged here and also carried into the task through CompleteTask.
                    if (e.Error != null) Log.LogException(e.Error);
                    SendBatchJobMessage(BatchJobMessage.CreateCompletedMessage(BatchJobType.Print, jobId, e));
                    chartUpdater.Dispose();
                    CompleteTask(printTcs, e);
                };

                // failed to start the job if we get this far; notify from a worker thread and touch the TaskCompletionSource here instead of the completed handler.
                if (printJob.PrintAsync() == false)
                {
                    var completedArgs = new PrintCompletedEventArgs(new ApplicationException("Job failed to start."), cancelled: false);
                    SendBatchJobMessage(BatchJobMessage.CreateCompletedMessage(BatchJobType.Print, jobId, completedArgs));
                    chartUpdater.Dispose();
                    CompleteTask(printTcs, completedArgs);
                }
                }
                catch (Exception ex)
                {
                    Log.LogException(ex);
                    var failedArgs = new PrintCompletedEventArgs(ex, cancelled: false);
                    SendBatchJobMessage(BatchJobMessage.CreateCompletedMessage(BatchJobType.Print, jobId, failedArgs));
                    if (chartUpdater != null) chartUpdater.Dispose();
                    CompleteTask(printTcs, failedArgs);
                }
            },
            TaskContinuationOptions.None
            );

            return new AsyncBatchJobInfo(printTcs.Task, jobId);
        }

        private bool IsPrintQueueConnectedViaInternetPrintingProtocol(PrintQueue printQueue)
        {
            Contract.Requires(printQueue != null);

            try
            {
                string[] strings = { printQueue.QueuePort.Name, printQueue.FullName };
                return strings.Any(s => s != null && s.TrimStart().StartsWith("ipp://", StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception ex)
            {
                // Any failure reading queue properties is logged and treated as not IPP rather
                // than aborting the print job.
                Log.LogException(ex);
            }
            return false;
        }

        /// <summary>
        /// Builds a fresh PrintQueue from the server and queue names on the UI thread, so the job
        /// uses its own instance rather than the caller's. Returns a task whose result is null on
        /// any failure.
        /// </summary>
        private Task<PrintQueue> PreparePrintQueueForBatchJobAsync(PrintQueue sourcePrintQueue)
        {
            Contract.Requires(sourcePrintQueue != null);

            string printServerName,
                printQueueName;
            try
            {
                // The names are read up front on the calling thread; if they cannot be read the
                // result is an already-finished task holding null.
                printServerName = sourcePrintQueue.HostingPrintServer.Name;
                printQueueName = sourcePrintQueue.FullName;
            }
            catch (Exception ex)
            {
                Log.LogException(ex);
                return Tasks.FromResult<PrintQueue>(null);
            }

            Task<PrintQueue> printQueueTask = Coordinator.ScheduleOnUI(() =>
            {
                try
                {
                    var printServer = new PrintServer(printServerName);
                    return printServer.GetPrintQueue(printQueueName);
                }
                catch (Exception ex)
                {
                    var exception = new ApplicationException(string.Format("Failed to connect to print queue '{0}' on server '{1}'.", printQueueName, printServerName), ex);
                    Log.LogException(exception);
                    return null;
                }
            }, TaskCreationOptions.None);


            // OnlyOnRanToCompletion means this step runs only when the scheduled lookup did not
            // fault or cancel.
            Task<PrintQueue> retVal = Coordinator.ContinueOnUI(printQueueTask, printQueue =>
            {
                try
                {
                    // A null queue from the lookup step makes this line throw; the catch below
                    // then turns that into a null result.
                    printQueue.CurrentJobSettings.Description = "Chart List Batching";
                    return printQueue;
                }
                catch (Exception ex)
                {
                    var exception = new ApplicationException(string.Format("Failed to set job description to print queue '{0}' on server '{1}'.", printQueueName, printServerName), ex);
                    Log.LogException(exception);
                    return null;
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion
            );

            return retVal;
        }

        /// <summary>
        /// Create a ChartlistBatcher and begin exporting charts based on the specified jobInfo.  Returns immediately.
        /// The GetTask() method of the returned object can be awaited to wait for job complete.
        /// The GetTask() object can also be polled periodically until completed.
        /// If the task is null, the job failed to initialize and Exception info will be available in the ExceptionDispatchInfo. 
        /// Re-throw the Exception with ExceptionDispatchInfo.Throw().
        /// </summary>
        /// <param name="jobInfo">Print options</param>
        /// <param name="currentChart">the current chart document; used in cases of batching that have no charts to process (System-variable-only print)</param>
        public AsyncBatchJobInfo ExportJobAsync(ExportJobInfo jobInfo, ChartDocument currentChart)
        {
            IDisposable timerSnapshot = _timer.CreateSnapshotScopeGuard("Export Job");
            var exportTcs = new TaskCompletionSource<object>();
            exportTcs.Task.ContinueWith(antecedentTask => PrintTimer(timerSnapshot));

            if (jobInfo == null) throw new ArgumentNullException("jobInfo");

            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "PrintExport", () => new
            {
                type = "Export",
                format = jobInfo.ExportOptions.OutputFormat.ToString(),
                chartsPerPage = jobInfo.BatchOptions.PageLayout.ChartsPerPage,
                groupBy = jobInfo.BatchOptions.PageLayout.GroupBy.ToString(),
                layout = jobInfo.BatchOptions.PageLayout.Layout.ToString(),
                orientation = jobInfo.BatchOptions.PageLayout.PageOrientation.ToString(),
                styleset = jobInfo.BatchOptions.StylesetGuiPathInfo.ToString(),
                tickers = jobInfo.BatchOptions.Tickers.Count(),
                chartGuiFilePaths = jobInfo.ChartGuiFilePaths.Count(),
                chartlistGuiFilePath = jobInfo.ChartlistGuiFilePath.ToString(),
                titleHeadingsPresent = jobInfo.BatchOptions.PageTitle.Headings.Any(),
                pageHeadingsPresent = jobInfo.BatchOptions.PageHeader.Headings.Any(),
                footerHeadingsPresent = jobInfo.BatchOptions.PageFooter.Headings.Any()
            });

            var coordinator = Services.GetService<ICoordinator>();
            if (coordinator == null) throw new InvalidOperationException(IcsApplicationStrings.CoordinatorServiceRequiredError);

            _isFullyCancelled.Reset();

            // pass execution over to job thread
            int jobId = JobCount++;
            // Unlike printing, export has no queue to prepare, so all the work is scheduled
            // straight onto the UI thread.
            coordinator.ScheduleOnUI(() =>
            {
                BatchingServiceChartUpdater chartUpdater = null;
                try
                {
                // A different version of the batching components that use a private instance of chart.
                var spooler = new MemoryStreamChartSpooler(Services, jobInfo.ExportOptions.OutputFormat);
                chartUpdater = new BatchingServiceChartUpdater(Services, jobInfo, currentChart);
                var reader = new ChartlistBatcher(jobInfo.BatchOptions, jobInfo.ChartGuiFilePaths, chartUpdater);

                // Chartlist Batching -cache tickers/Date Params. 
                // BatchingServices resolves ExportJobManager services scope. 
                // Single instance of ExportJobManager per job.
                // Get cache from services
                var tickerCache = Services.GetServiceOrThrow<TickerMetadataCache>();
                var job = new ExportJobManager(jobInfo, reader, spooler, _token, tickerCache);

                job.ExportProgressChanged += (sender, e) =>
                {
                    SendBatchJobMessage(BatchJobMessage.CreateProgressMessage(BatchJobType.Export, jobId, e));
                };

                job.ExportCompleted += (sender, e) =>
                {
                    if (e.Error != null)  Log.LogException(e.Error);
                    SendBatchJobMessage(BatchJobMessage.CreateCompletedMessage(BatchJobType.Export, jobId, e));
                    chartUpdater.Dispose();
                    CompleteTask(exportTcs, e);
                };

                // Here the init message goes out after the handlers are attached. In the print
                // path it is sent first, before the queue check.
                SendBatchJobMessage(BatchJobMessage.CreateInitMessage(BatchJobType.Export, jobId));

                // failed to start the job if we get this far; notify from a worker thread and touch the TaskCompletionSource here instead of the completed handler.
                if (job.ExportAsync() == false)
                {
                    var completedArgs = new ExportCompletedEventArgs(new ApplicationException("Job failed to start."), cancelled: false);
                    SendBatchJobMessage(BatchJobMessage.CreateCompletedMessage(BatchJobType.Export, jobId, completedArgs));
                    chartUpdater.Dispose();
                    CompleteTask(exportTcs, completedArgs);
                }
                }
                catch (Exception ex)
                {
                    Log.LogException(ex);
                    var failedArgs = new ExportCompletedEventArgs(ex, cancelled: false);
                    SendBatchJobMessage(BatchJobMessage.CreateCompletedMessage(BatchJobType.Export, jobId, failedArgs));
                    if (chartUpdater != null) chartUpdater.Dispose();
                    CompleteTask(exportTcs, failedArgs);
                }
            }, TaskCreationOptions.None);

            return new AsyncBatchJobInfo(exportTcs.Task, jobId);
        }

        /// <summary>
        /// Runs exactly once per job. The Try* setters mean a second completion for the same source
        /// is ignored, but the cancel event is set each time.
        /// </summary>
        private void CompleteTask(TaskCompletionSource<object> task, AsyncCompletedEventArgs e)
        {
            Contract.Requires(task != null);
            Contract.Requires(e != null);

            // Setting this releases any thread blocked in Cancel(), whatever the outcome.
            _isFullyCancelled.Set();

            if (e.Cancelled)
            {
                task.TrySetCanceled();
            }
            else if (e.Error != null)
            {
                task.TrySetException(e.Error);
                // Marks the fault as observed, so an error task that nobody awaits does not raise
                // an unobserved-task exception.
                task.Task.ObserveException();
            }
            else
            {
                task.TrySetResult(null);
            }
        }

        /// <summary>
        /// Execute an arbitrary Action on the service provider's thread.
        /// </summary>
        /// <param name="batchAction">Action to performing with the service provider. Should never touch the chart document itself. Should not throw.</param>
        public Task ExecuteActionAsync(Action<IServiceProvider> batchAction)
        {
            Contract.Requires(null != batchAction);

            Task retVal = Coordinator.ScheduleOnUI(() => batchAction(Services), TaskCreationOptions.None);
            
            return retVal;
        }

        /// <summary>
        /// Blocks until the cancel request succeeds.
        /// </summary>
        public void Cancel()
        {
            // Does not signal the cancellation token itself. It only waits until the running job
            // has called CompleteTask.
            _isFullyCancelled.Wait();
        }

        /// <summary>
        /// Has BatchingServices clean up its members after a batch job is finished.
        /// </summary>
        public void Dispose()
        {
            if (IsDisposed) return;

            // Must be called on the UI thread; the services disposed below are accessed there.
            Coordinator.VerifyUIAccess();

            // dispose members of the cached services
            var dataFetcher = Services.GetServiceOrThrow<DataFetcher>();
            dataFetcher.Dispose();

            ICoordinator coordinator = Coordinator;
            // Coordinator is disposed only if the instance happens to implement IDisposable.
            var disposeCoordinator = coordinator as IDisposable; // not typesafe
            if (disposeCoordinator != null) disposeCoordinator.Dispose(); 

            var formulaMetadataCache = Services.GetServiceOrThrow<GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>>();
            var chart = Services.GetServiceOrThrow<IChartWrapper>();

            // dispose of additional services created here that are disposable
            // icspp and shadow chart created on-demand are IDisposable
            // chart objects and chart services created on demand are IDisposable
            var disposables = Services.ServicesThatAreInitialized
                .Select(s => new {Key = s, Value = s as IDisposable})
                .Where(a => a.Value != null && a.Value != formulaMetadataCache && a.Value != dataFetcher && a.Value != chart && a.Value != this && a.Value != disposeCoordinator);
            // Disposes only initialized services, skipping the ones already disposed above, the
            // formula cache, the chart and this object itself, so none is disposed twice and there
            // is no recursion.
            foreach (var disposable in disposables.Select(a => a.Value))
            {
                disposable.Dispose();
            }
            
            // Disposed after the services, so a Cancel() call that arrives after Dispose would
            // throw rather than block.
            _isFullyCancelled.Dispose();

            _timer.Dispose();

            IsDisposed = true;
            GC.SuppressFinalize(this);
        }
    }
}
