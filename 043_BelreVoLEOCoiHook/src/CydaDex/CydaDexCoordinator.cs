/*
 * Refreshes a batch of queued table formulas and records a result text for each one. Callers queue
 * formulas; the refresh then clears each table's output on the calling thread and starts a
 * background task per table to fetch and write it. The calling thread pumps until every task is
 * done: it sleeps, runs the actions that tasks queued for it, updates the progress meter at most
 * every 300 ms and processes events. State shared across threads includes the lock-guarded
 * pending-work set, the concurrent results dictionary read by GetFormulaRefreshResult, the
 * main-thread action queue and a single cancellation source.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.LEO.CoiHook.Stach;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Cydadex.Proto.General;
using OpenTracing;
using static BelreVo.OpenTracing.OtExceptionExtensions;
using static BelreVo.OpenTracing.OtExtensions;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    internal partial class CydaDexCoordinator : IAsyncExecutor
    {

        /// <summary>
        /// Templates whose {0} is filled with the formula name by FormulaMessage; the no-data text
        /// has no placeholder and is stored as is.
        /// </summary>
        private const string AuthenticationErrorFormulaText = "Refresh failed to complete due to authentication issue, ={0} not updated. Please " +
            "restart Excel and try again, contact BelreVo Support if failure persists.";

        private const string CanceledFormulaText = "Refresh canceled, ={0} not updated";

        private const string GenericErrorFormulaText = "Refresh failed to complete due to an error, ={0} not updated. Please try again, contact " +
            "BelreVo Support if failure persists.";

        private const string NoDataFormulaText = "No data available for the selected identifier(s) and date(s). Please adjust your inputs and try " +
            "again, contact BelreVo Support for further assistance.";

        private readonly OfficeAppInfo _appInfo; // Set in constructor
        private readonly LeoExcelApp _excel;

        /// <summary>
        /// Only the refresh constructor sets this; the formula-only constructor leaves it at the
        /// enum's default value.
        /// </summary>
        private readonly Constants.RefreshScope _scope;

        /// <summary>
        /// Caches the feature check: it runs on the first read of _isCydaDexAuditEnabled, and later
        /// reads, including those from background tasks, reuse the cached answer.
        /// </summary>
        private bool? _cydadexAuditRolloutFlag = null;

        private bool _isCydaDexAuditEnabled
        {
            get
            {
                if (!_cydadexAuditRolloutFlag.HasValue)
                {
                    _cydadexAuditRolloutFlag = AtlasProductValidity.IsAtlasFeatureActive("CydadexAudit");
                }

                return _cydadexAuditRolloutFlag.Value;
            }
        }

        /// <summary>
        /// Written from background tasks and read by GetFormulaRefreshResult, hence a concurrent
        /// dictionary keyed by formula.
        /// </summary>
        private ConcurrentDictionary<CydaDexFormula, object> _formulaResults = new ConcurrentDictionary<CydaDexFormula, object>();

        /// <summary>
        /// True for the whole of RefreshQueuedTables; QueueCydaDexRefresh throws while it is set.
        /// </summary>
        private bool _isRefreshing = false;

        /// <summary>
        /// Work items still running. They are added on the calling thread and removed in each
        /// task's finally block, and the set itself is the lock object. The pump loop ends when the
        /// set is empty.
        /// </summary>
        private HashSet<FormulaWork> _pendingFormulaWork = new HashSet<FormulaWork>();

        private static ThreadLogger _logger = new ThreadLogger("CydaDexCoordinator");

        private List<CydaDexFormula> _queuedTables = new List<CydaDexFormula>();

        /// <summary>
        /// Its token is passed to every FormulaWork this instance creates, including the one built
        /// for audit information.
        /// </summary>
        private CancellationTokenSource _cancelSource = new CancellationTokenSource();

        /// <summary>
        /// Actions that background tasks need run on the thread that runs the pump loop; they are
        /// added by EnqueueAsync and drained by DoPendingMainThreadWork.
        /// </summary>
        private ConcurrentQueue<Action> _mainThreadWork = new ConcurrentQueue<Action>();

        /// <summary>
        /// Example: CanceledFormulaText with a formula named X gives "Refresh canceled, =X not
        /// updated".
        /// </summary>
        private static string FormulaMessage(string messageWithFormulaPlaceholder, CydaDexFormula formula)
        {
            return string.Format(messageWithFormulaPlaceholder, formula.Name);
        }

        /// <summary>
        /// Evaluated on every read, so the timestamp is the local time at which the success result
        /// is stored, in the current culture's format.
        /// </summary>
        private static string SuccessfulRefreshFormulaText => "Refreshed at " + DateTime.Now;

        /// <summary>
        /// Initializes a new instance of the <see cref="CydaDexCoordinator"/> class.
        /// 
        /// Main constructor to use for refreshes. Handles refreshing the active workbook.
        /// </summary>
        /// <param name="excel">Excel Application.</param>
        public CydaDexCoordinator(LeoExcelApp excel, Constants.RefreshScope scope)
        {
            _excel = excel;
            _appInfo = _excel.GetOfficeAppInfo();
            _scope = scope;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CydaDexCoordinator"/> class.
        ///
        /// Main constructor to use for sources that want to compute from formula. Does not support updating progress bar.
        /// </summary>
        /// <param name="excel">Excel Application.</param>
        public CydaDexCoordinator(LeoExcelApp excel)
        {
            // No scope is assigned here, so a refresh run on this instance would pass the default
            // scope to the name handler.
            _excel = excel;
            _appInfo = _excel.GetOfficeAppInfo();
        }

        /// <summary>
        /// Queues an CYDADEX formula to be refreshed. Cannot be called while a refresh is in progress.
        /// </summary>
        /// <param name="formula">The CYDADEX formula components to request.</param>
        public void QueueCydaDexRefresh(CydaDexFormula formula)
        {
            // The queue is enumerated by the refresh loop, and adding to a List during that
            // foreach would break the enumerator.
            if (_isRefreshing)
            {
                throw new InvalidOperationException("Cannot queue more requests while a refresh is currently in progress");
            }
            _queuedTables.Add(formula);
        }

        /// <summary>
        /// Determines if the coordinator has any tables to refresh
        /// </summary>
        /// <returns>True if the coordinator has any queued tables; otherwise, false</returns>
        public bool HasQueuedTables()
        {
            return _queuedTables.Count > 0;
        }

        /// <summary>
        /// Executes tracing and calls the code exeuting CYDADEX refresh
        /// </summary>
        /// <param name="operationId">Unique Guid retrieved from web </param>
        public void RefreshQueuedTablesTraced(string operationId)
        {
            // The root span stays active for the whole refresh, so spans started inside it without
            // an explicit parent can attach to it.
            using (var rootSpan = "cydadex - refresh queued tables".InitSpan().StartActive())
            {
                RefreshQueuedTables(operationId);
            }
        }

        private void RefreshQueuedTables(string operationId)
        {
            // Collects per-table metrics and outcomes; the finally block sends it even when the
            // refresh throws.
            RefreshResult refreshResult = new RefreshResult(operationId);
            CydaDexNameHandler cydaDexNameHandler = new CydaDexNameHandler(_excel, _scope);
            try
            {
                // Set inside the try so the finally block always clears it.
                _isRefreshing = true;
                _logger.Log(string.Format("Refreshing {0} tables", _queuedTables.Count));
                // Existing audit names are removed once, up front, unless only the selection is
                // refreshed. Each successful CydaDex table then rebuilds its names through
                // UpdateNames.
                if (_isCydaDexAuditEnabled && _scope != Constants.RefreshScope.Selection)
                {
                    cydaDexNameHandler.DeleteCydaDexNamesFromWorksheets();
                }
                var tableNum = 0;
                foreach (var formula in _queuedTables)
                {
                    // Checked before each table is started. On cancellation the remaining tables
                    // are never started and the exception skips the pump loop, so tasks already
                    // running are not waited on.
                    CancellationToken.ThrowIfCancellationRequested(); 
                    // The counter is incremented before use, so numbering starts at 1; the third
                    // table at "Sheet1!A1" is tagged "Table #3: A1".
                    formula.Tag = $"Table #{++tableNum}: {GetCellPortionOfAddress(formula.Address)}";
                    var tableSpan = Tracing.ForTable(
                        "cydadex - process table".InitSpan().WithTag("cydadex.operation_id", operationId), formula, tableNum)
                        .Start();
                    // Declared before the local function so UpdateNames captures it; it is
                    // assigned in the prep block before the task starts, and each iteration has
                    // its own variable.
                    FormulaWork work = null;
                    // Runs on the pump thread through EnqueueAsync. Failures are logged as
                    // warnings and swallowed, so the awaited task completes normally and the table
                    // stays recorded as succeeded.
                    void UpdateNames()
                    {
                        try
                        {
                            cydaDexNameHandler.UpdateNames((ProcessedCydaDex)work.Table);
                        }
                        catch (Exception e)
                        {
                            Log.Warn($"Unable to update names for CYDADEX formula in {work.Table.Formula.Address} to enable CYDADEX audit", e);
                        }

                    }
                    using ("cydadex - prep and clear".InitSpan().AsChildOf(tableSpan).StartActive())
                    {
                        // Receives the shared token, this coordinator, the progress callback and
                        // the table's span.
                        work = new FormulaWork(formula, CancellationToken, this, CallUpdateProgressMeter, tableSpan);
                        // Added before the task is started, so the pump loop cannot find the set
                        // empty while this table is still outstanding.
                        lock (_pendingFormulaWork) { _pendingFormulaWork.Add(work); }

                        // Output is cleared on the calling thread before fetching, so it is gone
                        // even if the fetch later fails.
                        Outputter.ClearOutputAndLabelRanges(work.Table);
                        refreshResult.AddTableMetrics(work.Table);
                    }

                    // Not awaited; completion is tracked only through removal from
                    // _pendingFormulaWork. Continuations run on pool threads because of
                    // ConfigureAwait(false).
                    Task.Run(async () =>
                    {
                        try
                        {
                            await work.FetchAndOutputTable().ConfigureAwait(false);
                            // Stored before the names are updated, so a name-update failure cannot
                            // change the success text.
                            TrySetFormulaSuccessResult(work.Table);
                            refreshResult.SetTableResult(work.Table, RefreshResult.TableRefreshResult.Succeeded);
                            if (_isCydaDexAuditEnabled && work.Table is ProcessedCydaDex)
                            {
                                // Awaiting keeps this work in the pending set until the pump loop
                                // has run UpdateNames; otherwise the loop could exit while the
                                // action is still queued.
                                await EnqueueAsync(UpdateNames).ConfigureAwait(false);
                            }
                        }
                        catch (Exception e)
                        {
                            // The formula's result text is chosen from the exception type;
                            // cancellations are recorded as Canceled and every other exception as
                            // Failed.
                            TrySetFormulaFailureResult(formula, e);
                            RecordFailureInTrace(tableSpan, e);
                            if (e is OperationCanceledException)
                            {
                                Log.Warn($"Formula in {formula.Address} was canceled");
                                refreshResult.SetTableResult(work.Table, RefreshResult.TableRefreshResult.Canceled);
                            }
                            else
                            {
                                Log.Error($"Could not get result for formula in {formula.Address}", e);
                                refreshResult.SetTableResult(work.Table, RefreshResult.TableRefreshResult.Failed, e);
                            }
                        }
                        finally
                        {
                            // Runs on every outcome, so the pump loop ends once each started task
                            // has finished.
                            lock (_pendingFormulaWork) { _pendingFormulaWork.Remove(work); }
                            tableSpan.Finish();
                        }
                    }); // task.Run
                } // foreach

                // A value of -1 or less disables sleeping and the loop spins; a value of 10 sleeps
                // 10 ms per pass.
                var sleepValue = Settings.PumpingSleepMs;
                // Starts at the current time, so the first pass that finds time has moved on
                // updates the meter; afterwards updates are at least 300 ms apart.
                var timeForNextProghress = DateTime.Now;
                while (HasPendingFormulaWork())
                {
                    if (sleepValue > -1) { Thread.Sleep(sleepValue); }
                    DoPendingMainThreadWork();
                    if (DateTime.Now > timeForNextProghress)
                    {
                        timeForNextProghress = DateTime.Now + TimeSpan.FromMilliseconds(300.0);
                        CallUpdateProgressMeter();
                    }
                    // Lets the host process its messages while this thread waits for the tasks.
                    ThreadUtils.DoEvents();
                }

            }
            catch (Exception e)
            {
                // Rethrown after logging; the finally block still clears _isRefreshing and sends
                // the usage log.
                Log.Error("Failed to refresh all of the queued tables", e);
                throw;
            }
            finally
            {
                _isRefreshing = false;
                refreshResult.SendRefreshUsageLog();
            }
        }

        /// <summary>
        /// Returns an empty request info when the response does not have exactly one package,
        /// exactly one data-item format and one identifier, or when the format has no datalink id.
        /// Packages come from the fetched holder, but the row/column direction comes from
        /// work.Table. Scaling is floored, so 1000.7 becomes "1000", and the company name is always
        /// empty.
        /// </summary>
        private static CydaDexAuditRequestInfo ParseResultIntoAuditInfo(CydaDexFormula formula, FormulaWork work, TableHolder table)
        {
            var requestInfo = new CydaDexAuditRequestInfo();
            var packages = table.Packages;
            if (packages.Count != 1)
            {
                Log.Warn("CYDADEX Audit Response Malshaped: Cell Audit Aborted");
                return requestInfo;
            }
            IStachData stachData = packages[0].StachData;
            IProcessedTable table0 = work.Table;
            var direction = table0.DataItemsInRow ? FormatInfo.ApplyDirection.Rows : FormatInfo.ApplyDirection.Columns;
            var dataItemFormats = StachParser.GetFormatMetadata(stachData, direction);
            Cydadex.Proto.General.DimensionSpec identifiers = CydaDexService.GetIdentifiersData(table0);
            if (dataItemFormats.Length != 1 || identifiers.Values.Count != 1 || dataItemFormats[0].DatalinkIds.Length < 1)
            {
                Log.Warn("CYDADEX Audit Response Malshaped: Cell Audit Aborted");
                return requestInfo;
            }
            requestInfo = new CydaDexAuditRequestInfo(
                identifier: identifiers.Values[0],
                companyName: "",
                category: dataItemFormats[0].Category,
                scaling: Math.Floor(dataItemFormats[0].Scaling).ToString(),
                datalinkId: dataItemFormats[0].DatalinkIds[0],
                formulaCellContents: formula.FormulaCell.Value.ToString());
            return requestInfo;
        }

        /// <summary>
        /// Blocks on the fetch. Any error is logged and swallowed, and the serialized empty request
        /// info is returned instead.
        /// </summary>
        private Dictionary<string, string> FetchAuditInfo(CydaDexFormula formula, FormulaWork work)
        {
            var requestInfo = new CydaDexAuditRequestInfo();
            try
            {
                TableHolder holder = work.FetchTable().Result;
                requestInfo = ParseResultIntoAuditInfo(formula, work, holder);
            }
            catch (Exception e)
            {
                if (e is OperationCanceledException)
                {
                    Log.Warn($"Formula in {formula.Address} was canceled");
                }
                else
                {
                    Log.Error($"Could not get result for formula in {formula.Address}", e);
                }
            }
            return requestInfo.SerializeToDictionary();
        }

        /// <summary>
        /// Return a function that returnn a <see cref="Dictionary{String, String}" /> containing information that will be shown from the audit CYDADEX tab in Excel.
        /// Call in the main thread only.
        /// </summary>
        public Func<Dictionary<string, string>> GetAuditInformation(CydaDexFormula formula)
        {
            try
            {
                // The work item is built now, without a progress callback or span; the fetch
                // happens only when the returned function is invoked. The try covers construction
                // only.
                var work = new FormulaWork(formula, CancellationToken, this, null, null);

                Dictionary<string, string> FailOnFromIdentifier()
                {
                    return FetchAuditInfo(formula, work);
                }
                return FailOnFromIdentifier;
            }
            catch (Exception e)
            {
                Log.Error("Failed to get audit information for the table", e);
                throw;
            }
        }

        private bool HasPendingFormulaWork()
        {
            // Uses the same lock as the add and remove calls made by the refresh loop and its
            // tasks.
            lock (_pendingFormulaWork)
            {
                return _pendingFormulaWork.Count > 0;
            }
        }

        private string GetCellPortionOfAddress(string address)
        {
            // With no '!' the index is -1 and the whole address is returned; "Sheet1!B2" gives
            // "B2".
            return address.Substring(address.LastIndexOf('!') + 1);
        }

        private void RecordFailureInTrace(ISpan span, Exception ex)
        {
            // Tracing errors are swallowed so they cannot replace the caller's failure handling.
            try
            {
                if (ex is OperationCanceledException)
                {
                    span.SetCanceled();
                }
                else
                {
                    span.LogException(ex);
                }
            }
            catch
            {
                // no-op
            }
        }

        /// <summary>
        /// Enqueue an action that needs to be run on the main thread. This should be called from a task.
        /// </summary>
        /// <param name="mainThreadAction">The action to run on the main thread</param>
        /// <returns>A task that can be awaited on</returns>
        public Task EnqueueAsync(Action mainThreadAction)
        {
            // The returned task completes only when DoPendingMainThreadWork runs the action, so
            // waiting on it from the pumping thread would stall. An exception thrown by the action
            // is moved onto the task.
            var waitForOutput = ThreadUtils.CreateSafeTaskCompletionSource<object>();
            void localAction()
            {
                try
                {
                    mainThreadAction();
                    waitForOutput.SetResult(null);
                }
                catch (Exception e)
                {
                    waitForOutput.SetException(e);
                }
            }
            _mainThreadWork.Enqueue(localAction);
            return waitForOutput.Task;
        }

        private void DoPendingMainThreadWork()
        {
            // Also runs actions queued while draining. Each action is the wrapper from
            // EnqueueAsync, which catches its own exceptions, so one failure does not stop the
            // loop.
            while (_mainThreadWork.TryDequeue(out Action work))
            {
                work();
            }
        }

        /// <summary>
        /// Builds a message from the queued tables.
        /// </summary>
        /// <returns>Returns a message describing the tables that are queued.</returns>
        public string QueuedTablesMessage()
        {
            try
            {
                if (_queuedTables == null)
                {
                    throw new InvalidOperationException("TableTypes called with no queued tables");
                }
                // Only these two formula types are counted. Two CydaDex formulas and one report
                // give "2 =CYDADEXs and 1 =FDSREPORTs"; an empty queue gives "".
                var tables = _queuedTables.Where((formula) => formula.Type == TableFormulaType.CydaDex).Count();
                var reports = _queuedTables.Where((formula) => formula.Type == TableFormulaType.AlvatecReport).Count();
                var message = "";
                if (tables > 0)
                {
                    message += $"{tables} =CYDADEXs";
                }
                if (reports > 0)
                {
                    if (tables > 0) { message += " and "; }
                    message += $"{reports} =FDSREPORTs";
                }
                return message;
            }
            catch (Exception e)
            {
                Log.Error(e);
                // Fallback text used whenever building the counted message fails.
                return "=CYDADEXs and/or =FDSREPORTs";
            }
        }

        /// <summary>
        /// Cancels the coordinator.
        /// </summary>
        public void Cancel()
        {
            // The cancellation reaches every work item through the shared token; the refresh loop
            // stops before starting the next table.
            _cancelSource?.SafeCancelAsync();
        }

        /// <summary>
        /// Expose the coordinator's <see cref="System.Threading.CancellationToken"/>.
        /// </summary>
        public CancellationToken CancellationToken => _cancelSource.Token;

        /// <summary>
        /// Sets the action for updating the native progress meter
        /// </summary>
        public Action UpdateProgressMeter { get; internal set; }

        private void CallUpdateProgressMeter()
        {
            try
            {
                // Exceptions from the host's callback are logged rather than thrown, so they
                // cannot end the pump loop or fail a table's task.
                UpdateProgressMeter?.Invoke();
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        /// <summary>
        /// Get the result of retrieve
        /// </summary>
        /// <param name="formula">The FDS formula to get result</param>
        /// <returns>If no matching formula is found, Constants.ErrCalc is returned.</returns>
        public object GetFormulaRefreshResult(CydaDexFormula formula)
        {
            // Results are keyed by the formula instance, so lookup relies on CydaDexFormula's
            // equality. A formula that has not finished refreshing, or has never refreshed, yields
            // Constants.ErrCalc.
            return _formulaResults.TryGetValue(formula, out object result)
                ? result
                : Constants.ErrCalc;
        }

        private void TrySetFormulaResult(CydaDexFormula formula, object tableFormulaValue)
        {
            // A null formula cannot be a dictionary key, so nothing is stored.
            if (formula == null)
            {
                return;  // don't have the information we need.
            }
            try
            {
                // The indexer overwrites any earlier entry, so the latest result for a formula
                // wins.
                _formulaResults[formula] = tableFormulaValue;
            }
            catch (Exception e)
            {
                Log.Error($"Failed to set formula result for {formula}", e);
            }
        }

        /// <summary>
        /// Checked in order. A null exception falls through to the generic text. Service failures
        /// show their own message only when the exception allows it, while report service failures
        /// always do.
        /// </summary>
        private void TrySetFormulaFailureResult(CydaDexFormula formula, Exception ex = null)
        {
            string result;
            if (ex is System.OperationCanceledException)
            {
                result = FormulaMessage(CanceledFormulaText, formula);
            }
            else if (ex is CydaDexService.NotAuthenticatedException)
            {
                result = FormulaMessage(AuthenticationErrorFormulaText, formula);
            }
            else if (ex is BelreVo.LEO.CoiHook.Stach.StachData.TableEmptyException)
            {
                result = NoDataFormulaText;
            }
            else if (ex is CydaDexService.CydaDexServiceFailureException)
            {
                if (((CydaDexService.CydaDexServiceFailureException)ex).MessageCanBeSetIntoExcel())
                {
                    result = ex.Message;
                }
                else
                {
                    result = FormulaMessage(GenericErrorFormulaText, formula);
                }
            }
            else if (ex is CydaDexService.AlvatecReportServiceFailureException)
            {
                result = ex.Message;
            }
            else
            {
                result = FormulaMessage(GenericErrorFormulaText, formula);
            }
            TrySetFormulaResult(formula, result);
        }

        private void TrySetFormulaSuccessResult(IProcessedTable table)
        {
            // Other table types get no scaling text.
            var scalingMessage = "";
            if (table is ProcessedCydaDex)
            {
                scalingMessage = (table as ProcessedCydaDex).ScalingMessage;
            }
            // The timestamp is taken when the result is stored. For ProcessedCydaDex, the table's
            // scaling message is appended with no separator.
            TrySetFormulaResult(table.Formula, SuccessfulRefreshFormulaText + scalingMessage);
        }
    }
}
