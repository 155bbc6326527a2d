/*
 * Refreshes CYDADEX and FDSREPORT worksheet formulas in three phases and answers the formulas'
 * callbacks during them. RefreshCydaDexs creates a CydaDexCoordinator for the scope, saves Excel
 * state and runs RefreshCydaDexImpl inside a tracing span. That method finds the matching formulas
 * and sets _mode to RefreshingTableData. It then recalculates, so each formula's call to
 * ProcessCydaDex queues a request with the coordinator. After the coordinator fetches the queued
 * tables, _mode becomes ReturningFormulaText and the calculation mode is restored; ProcessCydaDex
 * then hands each formula its result. _mode, _tableCoordinator and _cydaDexsCurrentlyRefreshing
 * are shared between the driver and ProcessCydaDex, so the mode must be set before each
 * recalculation.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.LEO.CoiHook.CydaDex;
using BelreVo.LEO.CoiHook.RefreshUtilities;
using BelreVo.OpenTracing;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using OpenTracing.Tag;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Resources = BelreVo.LEO.CoiHook.Properties.Resources;
using Trace = System.Diagnostics.Trace;
using Atlas = BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    internal partial class CydaDexRefresher
    {
        /// <summary>
        /// Calls to ProcessCydaDex behave according to this mode: first queue requests, then
        /// return results, otherwise serve cached circular-reference text or an error.
        /// </summary>
        enum CydaDexRefreshMode { NotInRefresh, RefreshingTableData, ReturningFormulaText }
        readonly ICoiDirectorInternal _director;
        readonly LeoExcelApp _excel;
        readonly string _operationId;
        readonly string _actionId;
        /// <summary>
        /// True when the event carries the IS_HARMONIZED_REFRESH property set to true. Both formula
        /// names are then refreshed whatever the action ID.
        /// </summary>
        readonly bool _isHarmonizedRefresh;

        /// <summary>
        /// Lives only for one RefreshCydaDexs call and is cleared in its finally. ProcessCydaDex
        /// returns before touching it in NotInRefresh mode.
        /// </summary>
        CydaDexCoordinator _tableCoordinator;
        CydaDexRefreshMode _mode;
        /// <summary>
        /// Number of formulas queued during the recalculation. It is passed to the progress meter
        /// and reset after retrieval.
        /// </summary>
        int _cydaDexsCurrentlyRefreshing;
        /// <summary>
        /// Keyed by the caller address from SafeGetAddress(true). It holds the message for cells
        /// that hit a circular reference and lasts as long as this refresher, so later calls
        /// outside a refresh return the same text.
        /// </summary>
        Dictionary<string, string> _circularRefRange;
        /// <summary>
        /// Set when a harmonized refresh finds no formulas.
        /// </summary>
        public bool CancelHarmonizedCompletionLog = false;
        private bool _shouldUseFilterSaver = false;


        public CydaDexRefresher(ICoiDirectorInternal director, string operationId, ICoiEvent coiEvent, bool shouldUseFilterSaver)
        {
            _ = director ?? throw new ArgumentNullException("Failed to construct CydaDexRefresher due to null director");
            _director = director;
            _excel = new LeoExcelApp(((ICoiContext)director.Context).Application as Application);

            _operationId = operationId;
            _actionId = coiEvent.ActionID;
            // coiEvent must also implement ICoiEvent2, or this cast throws and construction fails.
            _isHarmonizedRefresh = HasHarmonizedRefreshTag((ICoiEvent2)coiEvent);
            _circularRefRange = new Dictionary<string, string>();
            _shouldUseFilterSaver = shouldUseFilterSaver;

            Atlas.Log.Debug($"CydaDexRefresher created: _actionID={_actionId}, _isHarmonized={_isHarmonizedRefresh}");

            Tracing.InitLightStep();
        }

        private static bool HasHarmonizedRefreshTag(ICoiEvent2 coiEvent)
        {
            const string IS_HARMONIZED_REFRESH_TAG = "IS_HARMONIZED_REFRESH";
            // The property is read only when it exists; its value is unboxed to bool, so a
            // non-bool value throws.
            return coiEvent.PropertyExists(IS_HARMONIZED_REFRESH_TAG) && (bool)coiEvent.GetProperty(IS_HARMONIZED_REFRESH_TAG);
        }

        public bool IsFormulaToRefresh(string udfName)
        {
            // Upper-casing makes the match ignore case. A name refreshes when the action ID is its
            // own refresh action or the refresh is harmonized; unknown names are logged and
            // skipped.
            switch (udfName.ToUpper())
            {
                case "CYDADEX":
                    return _actionId == Constants.ActionIDForRefreshCydaDex || _isHarmonizedRefresh;
                case "FDSREPORT":
                    return _actionId == Constants.ActionIDForRefreshFdsReport || _isHarmonizedRefresh;
                default:
                    Atlas.Log.Error($"Unrecognized table formula type: {udfName}");
                    return false;
            }
        }

        public void RefreshCydaDexs(Constants.RefreshScope scope)
        {
            _tableCoordinator = new CydaDexCoordinator(_excel, scope);

            if (Settings.EnableGarbageCollection)
            {
                GarbageCollector.CollectGarbage();
            }

            try
            {
                using (new AtlasAndUsageTimer($"Refreshing CYDADEXs: {scope.ToString()}", _excel.GetOfficeAppInfo().Name, _excel.GetOfficeAppInfo().Version, "CoiMetric"))
                {
                    // When state cannot be saved the refresh is abandoned; the finally still
                    // restores state and clears the coordinator.
                    if (!_excel.SaveStateAndSuppressInput())
                    {
                        return;
                    }

                    switch (scope)
                    {
                        case Constants.RefreshScope.Workbook:
                            RefreshCydaDexTraced(scope);
                            break;

                        case Constants.RefreshScope.Worksheet:
                            // Activating each selected non-cache sheet and selecting its used
                            // range turns a sheet refresh into a selection. RefreshCydaDexImpl
                            // then treats that selection as the user selection, as it does for
                            // every scope except Workbook.
                            foreach (_Worksheet worksheet in LeoExcelApp.GetNonCacheWorksheets(_excel.UserSelectedSheets))
                            {
                                worksheet.Activate();
                                worksheet.UsedRange.Select();
                            }
                            RefreshCydaDexTraced(scope);
                            break;

                        case Constants.RefreshScope.Selection:
                            RefreshCydaDexTraced(scope);
                            break;

                        default:
                            Atlas.Log.Error($"Failed to refresh {scope.ToString()} scope is not defined");
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                Atlas.Log.Error("Unable to return value for =CYDADEX function", e);

                // After a user cancel the error is only logged, with no dialog.
                if (!_excel.CancelRequested)
                {
                    CustomDialog.ShowError($"{Resources.RefreshCydaDexErrMsg}:\n{e.Message}");
                }
            }
            finally
            {
                _excel.RestoreState();
                _tableCoordinator = null;
            }
        }

        void RefreshCydaDexTraced(Constants.RefreshScope scope)
        {
            try
            {
                using (OtExtensions
                    .InitSpan("RefreshCydaDex")
                    .WithTag("cydadex.workbook_id", _excel.GetWorkbookId())
                    .WithTag("cydadex.user", Atlas.UserInformation.UserName)
                    .WithTag("cydadex.serial", Atlas.UserInformation.Serial)
                    .WithTag("cydadex.fendemex_version", Atlas.UserInformation.FendemexVersion)
                    .WithTag("cydadex.operation_id", _operationId)
                    .StartActive())
                {
                    RefreshCydaDexImpl(scope);
                }
            }
            finally
            {
                // Telemetry is sent even when the refresh throws.
                Tracing.SendTelemetry();
            }
        }

        /// <summary>
        /// Rebuilt on each read and lists only the names IsFormulaToRefresh accepts. For example, a
        /// CYDADEX refresh action without the harmonized tag searches for "CYDADEX" alone.
        /// </summary>
        private ExcelApplication.FormulaFindParams FindParams =>
            new ExcelApplication.FormulaFindParams(new string[] { "CYDADEX", "FDSREPORT" }.Where(udfName => IsFormulaToRefresh(udfName)).ToArray(), null, false);

        void RefreshCydaDexImpl(Constants.RefreshScope scope)
        {
            bool useUserSelection = scope != Constants.RefreshScope.Workbook;

            using (LeoProgressMeter progMeter = new LeoProgressMeter(_director, Resources.RefreshingCydaDexCodes, Resources.PreparingWorkbookMsg, null, LeoProgressMeter.State.StartConnecting))
            {
                SafeCompletionLogger completionLogger = null;
                string completionLogId = null;
                string refreshMsg;
                // The cancel handler flags the Excel wrapper and cancels the coordinator, which
                // stops both the find step and table retrieval.
                progMeter.Canceled += OnProgressMeterCancel;
                try
                {
                    using (OtExtensions.InitSpan(@"cydadex - find codes").StartActive())
                    using (new LoggingTimer(@"Find =CYDADEX codes"))
                    {
                        progMeter.StartFinding(Resources.FindCydaDexsMsg);
                        _excel.UserSelectionExists = useUserSelection;
                        _cydaDexsCurrentlyRefreshing = 0;
                        // While _mode is still NotInRefresh, any recalculation of these formulas
                        // would return only cached circular-reference text or an error.
                        _excel.Calculation = XlCalculation.xlCalculationManual; // Manual calcs (will be reverted at end of procedure)
                        _excel.StatusBar = Resources.FindCydaDexsMsg;
        
                        _excel.ScreenUpdating = false;   // Stop workbook repainting (will be turned back on at the end of the procedure)
                        _excel.FindFDSFormulas(null, FindParams, false);

                        // Set before the early return below, so a harmonized refresh with nothing
                        // found flags its completion log for cancellation.
                        CancelHarmonizedCompletionLog = _excel.FDSCodesFound == 0 && _isHarmonizedRefresh;

                        // Returning here happens before a completion logger exists, so the
                        // null-conditional End in the finally does nothing.
                        if (_excel.CancelRequested || _excel.FDSCodesFound == 0)
                        {
                            return;
                        }
                    }

                    completionLogger = new SafeCompletionLogger();
                    completionLogId = completionLogger.Start(_actionId + "Impl|LEOCoiHook.CoiHandler");

                    LogCydaDexRefreshUsage(scope);

                    using (OtExtensions.InitSpan(@"cydadex - queue requests").StartActive())
                    using (new LoggingTimer(@"Queue CYDADEX requests on-line"))
                    {
                        progMeter.StartQueueing(Resources.CydaDexQueueMsg);
                        _excel.StatusBar = Resources.CydaDexQueueMsg;
                        // Must be set before recalculation: the recalculated formulas call
                        // ProcessCydaDex, which then queues their requests.
                        _mode = CydaDexRefreshMode.RefreshingTableData;

                        // This recalculation is what fills the coordinator's queue through
                        // ProcessCydaDex.
                        _excel.CalculateFdsRanges();
                        // Stops when the user cancelled or no formula queued a table; the finally
                        // resets _mode.
                        if (_excel.CancelRequested || !_tableCoordinator.HasQueuedTables())
                        {
                            return;
                        }
                    }

                    using (OtExtensions.InitSpan(@"cydadex - retrieve results").StartActive())
                    using (new LoggingTimer(@"Retrieve CYDADEX results"))
                    {
                        // Status text built from the number of found formulas and the
                        // coordinator's summary of queued table types.
                        refreshMsg = RefreshMessage(_excel.FDSCodesFound, _tableCoordinator.QueuedTablesMessage());
                        progMeter.StartUpdating(refreshMsg, _excel.FDSCodesFound, _cydaDexsCurrentlyRefreshing);
                        _excel.StatusBar = refreshMsg;

                        // Filters are saved only on sheets where codes were found and are restored
                        // in the finally even if retrieval throws.
                        var filterSaver = FilterSaver.Create(_shouldUseFilterSaver, _excel, true, _excel.WorksheetsWithFDSCodesFound);

                        if (filterSaver.HasFilterErrors)
                        {
                            ProgressMeterWarnings.ShowFilterSaverWarning(filterSaver.WorksheetNamesWithFilterErrors, _excel, progMeter);
                        }
                        // Lets the coordinator repaint the meter with the same message while it
                        // retrieves tables.
                        _tableCoordinator.UpdateProgressMeter = () => { progMeter.UpdateStatus(refreshMsg); };
                        try
                        {
                            _tableCoordinator.RefreshQueuedTablesTraced(_operationId);
                        }
                        finally
                        {
                            filterSaver.RestoreFilters(true);
                        }
                        _cydaDexsCurrentlyRefreshing = 0;
                        // From here ProcessCydaDex returns each formula's result instead of
                        // queuing it. The switch comes before restoring the calculation mode, so
                        // any recalculation that follows sees the new mode.
                        _mode = CydaDexRefreshMode.ReturningFormulaText;
                        _excel.SetAutoCalcBasedOnPreviousState();
                    }

                    progMeter.Canceled -= OnProgressMeterCancel;
                }
                catch (Exception e)
                {
                    Atlas.Log.Error("Unable to return value for =CYDADEX function", e);
                    // Errors caused by cancelling end silently.
                    if (_excel.CancelRequested)
                    {
                        return;
                    }
                    // Show dialog on top of progress meter if it's still running
                    ShowErrorOnTopOfProgressMeterIfActive(progMeter, $"{Resources.RefreshCydaDexErrMsg}:\n{e.Message}");
                }
                finally
                {
                    // Always returns to NotInRefresh, so later recalculations cannot queue into a
                    // coordinator that RefreshCydaDexs is about to clear.
                    _mode = CydaDexRefreshMode.NotInRefresh;
                    try
                    {
                        // Any completion-logger failure is swallowed so nothing is thrown out of
                        // the finally.
                        completionLogger?.End(completionLogId);
                    }
                    catch
                    {
                    }
                }
            }
        }

        void OnProgressMeterCancel(object o, EventArgs e)
        {
            // Each step has its own try, so a failure while flagging the cancel does not skip the
            // coordinator's Cancel.
            try
            {
                _excel.CancelRequested = true;
                _excel.CheckAbort();
            }
            catch
            {
            }

            try
            {
                _tableCoordinator?.Cancel();
            }
            catch
            {
            }
        }

        static void LogCydaDexRefreshUsage(Constants.RefreshScope scope)
        {
            var usageDict = new Dictionary<string, string>();
            usageDict["APP"] = "Microsoft Excel";

            // Each scope maps to its own usage action ID; an unlisted scope logs nothing.
            switch (scope)
            {
                case Constants.RefreshScope.Workbook:
                    usageDict["ActionID"] = "FDSLEO.RefreshAllCydaDexs";
                    break;

                case Constants.RefreshScope.Worksheet:
                    usageDict["ActionID"] = "FDSLEO.RefreshCydaDexsInWorksheet";
                    break;

                case Constants.RefreshScope.Selection:
                    usageDict["ActionID"] = "FDSLEO.RefreshCydaDexsInSelection";
                    break;

                default:
                    return;
            }

            usageDict["COIComponent"] = "LEOCoiHook.CoiHandler";
            Log.Usage("CoiEvent", usageDict);
        }

        static void ShowErrorOnTopOfProgressMeterIfActive(LeoProgressMeter progressMeter, string errorMessage)
        {
            // The dialog is parented to the meter window while it still has a handle, so it shows
            // above the meter.
            if (progressMeter != null && progressMeter.WindowHandle != IntPtr.Zero)
            {
                CustomDialog.ShowError(errorMessage, true, progressMeter.WindowHandle);
            }
            else
            {
                CustomDialog.ShowError(errorMessage);
            }
        }

        public object ProcessCydaDex(ICoiEvent udfEvent)
        {
            string matrixCellFormulaAddress = string.Empty;
            string matrixExtentAddress = string.Empty;

            try
            {
                // Get the cell that we are being called from
                Range caller = _excel.Caller;
                // Taken before the mode check, so both the cache lookup and the circular-reference
                // handler have a key.
                matrixCellFormulaAddress = caller.SafeGetAddress(true);

                if (_mode == CydaDexRefreshMode.NotInRefresh)
                {
                    // Outside a refresh, cells cached from a circular reference keep their message
                    // and every other cell gets a calculation error.
                    return _circularRefRange.TryGetValue(matrixCellFormulaAddress, out string circularRef) ? circularRef : Constants.ErrCalc;
                }

                // The full extent address is used only in messages and logs.
                matrixExtentAddress = caller.SafeGetAddress();

                var formula = CydaDexFormula.Create(caller, udfEvent);
                if (_mode == CydaDexRefreshMode.RefreshingTableData)
                {
                    _tableCoordinator.QueueCydaDexRefresh(formula);
                    _cydaDexsCurrentlyRefreshing++;
                    // A calculation error is a placeholder while requests are queued; the real
                    // value comes back in ReturningFormulaText mode.
                    return Constants.ErrCalc;
                }
                else if (_mode == CydaDexRefreshMode.ReturningFormulaText)
                {
                    return _tableCoordinator.GetFormulaRefreshResult(formula);
                }
            }
            catch (CircularReferenceException e)
            {
                // The first circular reference in a cell stores the message and logs it; repeats
                // return the cached text without logging again. If building the text fails, the
                // cell falls through to a calculation error.
                try
                {
                    var circularRefText = CircularReferenceFormulaText(matrixExtentAddress);
                    if (!_circularRefRange.ContainsKey(matrixCellFormulaAddress))
                    {
                        _circularRefRange.Add(matrixCellFormulaAddress, circularRefText);

                        Atlas.Log.Error($"Unable to get result for cell in {matrixExtentAddress}", e);
                    }

                    return circularRefText;
                }
                catch (Exception e2)
                {
                    Atlas.Log.Error($"Failed to get result for circular reference formula text", e2);
                }
            }
            catch (Exception e)
            {
                Atlas.Log.Error($"Unable to return value for =CYDADEX function", e);
            }

            // Return error if unable to process CYDADEX
            return Constants.ErrCalc;
        }

        static string RefreshMessage(int items, string tableTypesMessage)
        {
            // Example: with 0 items the text is RecalculatingMsg; otherwise the table-types
            // message follows the Refreshing prefix.
            return items == 0 ? Resources.RecalculatingMsg :
                Resources.Refreshing + tableTypesMessage;
        }

        static string CircularReferenceFormulaText(string cellAddress)
        {
            return $"Circular reference detected in cell {cellAddress}. Unable to refresh =CYDADEX. Please correct and try again.";
        }

        static void VerifyCydaDexServiceAvailability(CancellationToken token)
        {
            // Only an Online status passes. NotAuthenticated throws NotAuthenticatedException with
            // the authentication message, and any other status throws a plain Exception with the
            // generic message, logged first.
            var status = CydaDexService.HealthCheck(token);
            if (status != CydaDexService.ServiceStatus.Online)
            {
                var notAuthenticated = status == CydaDexService.ServiceStatus.NotAuthenticated;
                var message = notAuthenticated ?
                    Resources.CydaDexServiceAuthenticationErrMsg :
                    Resources.CydaDexServiceGenericFailureErrMsg;
                var ex = notAuthenticated ?
                    new CydaDexService.NotAuthenticatedException(message) :
                    new Exception(message);
                Atlas.Log.Error($"Failed to get online because the status of service is {status.ToString()}, cannot refresh CYDADEXs");
                throw ex;
            }
        }
    }
}
