using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;
using BelreVo.Interop.DMNative;
using BelreVo.LEO.CoiHook.Fql;
using BelreVo.Utilities.Atlas;
using static BelreVo.Utilities.Atlas.Logger;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using static BelreVo.Utilities.Office.Excel.WorkbookPropertyBase<System.Enum>;
using H = BelreVo.LEO.CoiHook.CacheComparisonUtilities;
using P = BelreVo.LEO.CoiHook.Properties;

namespace BelreVo.LEO.CoiHook
{
    /// <summary>
    /// Includes code that replaces calls to BelreVo.Utilities.ExcelApplication code.
    /// Abstracts away any outdated Excel vocabulary with vocabulary used in LEO code.
    /// Includes special error handling for the LEO client.
    /// </summary>
    internal partial class LeoExcelApp : ExcelApplication
    {
        /// <summary>
        /// Get whether we should use Xml part cache
        /// </summary>
        private bool _shouldUseXmlPartShadowCache
        {
            get
            {
                return RegistryHelper.GetRegistryBoolSetting(@"Excel Link", @"WriteCacheV2", false);
            }
        }

       
        /// <summary>
        /// Handles model level errors on worksheet calculation.
        /// Rethrows the exception when the base class is allowed to throw (see UnsafeExcel)
        /// </summary>
        /// <param name="ex">exception if exists</param>
        /// <param name="error">error message if exists</param>
        [SkipInLogStack]
        protected override void HandleError(Exception ex = null, string error = null)
        {
            base.HandleError(ex, error);
            if (ex != null && _baseClassCanThrow)
            {
                // Inside an UnsafeExcel scope the exception is rethrown after the base class has
                // handled it.
                throw ex;
            }
        }

        /// <summary>
        /// string of names of all worksheets except for cache sheet
        /// </summary>
        public string ProtectedSheetNames
        {
            get { return string.Join(", ", ProtectedWorksheets.Where(worksheet => !worksheet.Name.Equals("__FDSCACHE__")).Select(worksheet => worksheet.Name).ToArray()); }
        }

        public override XlCalculation Calculation
        {
            get
            {
                return base.Calculation;
            }
            set
            {
                // track ranges unless in manual calculation mode
                this.TrackingDependents = value != XlCalculation.xlCalculationManual;
                base.Calculation = value;
            }
        }

        public bool TrackingDependents
        {
            set
            {
                _tracking = value;
                if (_tracking)
                {
                    // The array is sized to the current sheet count, with one slot per sheet, and
                    // is rebuilt each time tracking is turned on.
                    _dependentRanges = new Range[SheetsInActiveWorkbook.Count];
                }
            }

            get
            {
                return _tracking;
            }
        }

        public Constants.AutoResizeSetting AutoResizePerWrkBk
        {
            get
            {
                return _autoResize.Get(this);
            }

            set
            {
                _autoResize.SetOrDelete(value, this);
            }
        }

        public bool ScreenWasUpdating
        {
            get { return (null == _savedState) || _savedState.SavedScreenUpdating; }
        }

        public Sheets UserSelectedSheets
        {
            get { return (null == _savedState) ? null : _savedState.SavedSelectedSheets; }
        }

        public Constants.SearchOrderSetting WorkbookSearchOrder
        {
            get { return _searchOrder.Get(this); }
            set { _searchOrder.Set(value, this); }
        }

        /// <summary>
        /// Gets or sets the filter saver setting of the active workbook
        /// </summary>
        public Constants.FilterSaverSetting FilterSaverWorkbook
        {
            get { return _filterSaver.Get(this); }
            set { _filterSaver.SetOrDelete(value, this); }
        }

        /// <summary>
        /// Leo.COIHook_Merge implementation of the BelreVo Excel application object
        /// </summary>
        /// <param name="xl">The Excel application to wrap</param>
        public LeoExcelApp(Microsoft.Office.Interop.Excel.Application xl)
            : base(xl)
        {
            _oldAuditCells = new List<Range>();
            _newAuditCells = new List<AuditData>();

            _autoResize = new DeletableWorkbookProperty<Constants.AutoResizeSetting>("BelreVoAutoResize", Constants.AutoResizeSetting.AutoResizeNone, Constants.AutoResizeSetting.AutoResizeNone);
            _searchOrder = new WorkbookProperty<Constants.SearchOrderSetting>("=fdsSearchOrder", default(Constants.SearchOrderSetting));
            _filterSaver = new DeletableWorkbookProperty<Constants.FilterSaverSetting>("=fdsFilterSaver", Constants.FilterSaverSetting.None, Constants.FilterSaverSetting.None);
        }

        public bool SaveStateAndSuppressInput()
        {
            // States do not nest. A second save is refused so the first one, which is the user's
            // real state, is not lost.
            if (null != _savedState)
            {
                Log.Warn("Attempted to save Excel state when one was already present");
                return false;
            }

            if (CheckEditModeAndNotify("=FDS action"))
            {
                return false;
            }

            _savedState = new ExcelStateSaver(this);

            DisplayAlerts = false;

            // With several sheets grouped, later edits would apply to all of them, so only the
            // active sheet is kept selected.
            if (SelectedSheetsInActiveWindow.Count > 1)
            {
                SelectSheet(ActiveSheet, true);
            }

            // Input is blocked while the work runs. Esc stays available to interrupt calculation,
            // and CancelRequested is reset for the new run.
            Interactive = false;
            CalculationInterruptKey = XlCalculationInterruptKey.xlEscKey;
            EnableCancelKey = XlEnableCancelKey.xlInterrupt;
            CancelRequested = false;

            return true;
        }

        public void RestoreState()
        {
            if (null == _savedState) return;

            _savedState.RestoreSavedState(this);
            // The state is cleared after restoring so that the next SaveStateAndSuppressInput is
            // accepted.
            _savedState = null;

            StatusBar = false;

            UserSelectionExists = false;
            _fdsRanges = null;
            FDSCodesFound = 0;
            VolatileCodeDetected = false;
            CancelRequested = false;
            TrackingDependents = false;
            _dependentRanges = null;
            _oldAuditCells.Clear();
            _newAuditCells.Clear();
        }

        public bool CheckEditModeAndNotify(string action)
        {
            if (IsInEditMode)
            {
                Log.Warn(string.Format(CultureInfo.InvariantCulture, "Cannot perform {0} because workbook is in edit mode", action));
                CustomDialog.ShowError(P.Resources.EditModeWarning);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Mark the range as a range that was calculated by =FDS
        /// </summary>
        /// <param name="dependent">Range that is an independent by =FDS</param>
        public void AddDependent(Range dependent)
        {
            if (null == dependent) return;
            dynamic calledWorksheet = dependent.Worksheet;
            if (null == calledWorksheet) return;
            // Excel sheet indexes start at 1 while the per-sheet arrays start at 0. A sheet with
            // Index 3 is stored in slot 2.
            int worksheetIndexZeroBased = calledWorksheet.Index - 1; // because ranges collection is indexed from 0 while excel worksheets collection is indexed from 1

            // Null means tracking is off, which is the case in manual calculation mode and after
            // RestoreState.
            if (null == _dependentRanges) return;

            if (dependent.SafeHasArray())
            {
                // For an array formula the whole array block is tracked, not just the cell that
                // was reported.
                _dependentRanges[worksheetIndexZeroBased] = Union(_dependentRanges[worksheetIndexZeroBased], dependent.CurrentArray);
            }
            else
            {
                _dependentRanges[worksheetIndexZeroBased] = Union(_dependentRanges[worksheetIndexZeroBased], dependent);
            }
        }

        /// <summary>
        /// Whether there were any =FDS calculated ranges found
        /// </summary>
        /// <returns>True if there was at least one =FDS code calculated on the workbook</returns>
        public bool DependentRangesExist()
        {
            return null != _dependentRanges && _dependentRanges.Any(range => null != range);
        }

        /// <summary>
        /// Recalculate all of the dependent ranges that were detected during model refreshes
        /// These are ranges that are dependents of the =FDS formula, and usually FQL formulas
        /// </summary>
        public void CalculateDependentRanges()
        {
            if (null == _dependentRanges) return;

            for (int i = 0; i < _dependentRanges.Length; i++)
            {
                if (CancelRequested) return;
                try
                {
                    CalculateRange(_dependentRanges[i]);
                }
                catch (Exception ex)
                {
                    Log.Warn("Unable to refresh dependent ranges, attempting to refresh entire =FDS range instead", ex);
                    // If calculating the dependent range fails, the same sheet's full formula
                    // range is calculated instead. This relies on _fdsRanges having one slot per
                    // sheet, matching _dependentRanges.
                    CalculateRange(_fdsRanges[i]);
                }
            }
        }

        /// <summary>
        /// Calculates the Leo ranges
        /// </summary>
        public void CalculateFdsRanges()
        {
            if (null == _fdsRanges) return;

            foreach (Range fdsRange in _fdsRanges)
            {
                if (CancelRequested) return;
                CalculateRange(fdsRange);
            }
        }

        private static void CalculateRange(Range range)
        {
            if (null == range) return;
            dynamic sheet = range.Worksheet;
            if (null == sheet) return;
            // The sheet is activated before the calculation runs on it.
            sheet.Activate();
            range.Calculate();
            // Dirty is controlled by a registry setting that defaults to true. It marks the range
            // for recalculation as well.
            if (_shouldUseDirtyRangeCalculate)
            {
                // In some cases the simple worksheet.Calculate() appears ignored by excel
                range.Dirty();
            }
        }

        /// <summary>
        /// Whether to handle refreshing the given =FDS range
        /// If the user has selected a range, this returns whether the range overlaps the user's selection
        /// Otherwise returns true
        /// </summary>
        /// <param name="range">==FDS range</param>
        public bool IsInRefreshRange(Range range)
        {
            // When the user has selected a range, only formulas that overlap the found ranges are
            // refreshed. With no selection, every formula is refreshed.
            return !UserSelectionExists || _fdsRanges.Any(refreshRange => RangesIntersect(range, refreshRange));
        }

        public void SetAutoCalcBasedOnPreviousState()
        {
            // Semiautomatic calculation is used unless the saved state was fully automatic, or
            // there was no saved state.
            Calculation = (_savedState == null || _savedState.SavedCalcMode == XlCalculation.xlCalculationAutomatic) ?
                XlCalculation.xlCalculationAutomatic : XlCalculation.xlCalculationSemiautomatic;
        }

        /// <summary>
        /// A faster alternative to Excel.Interactive = true so that users can escape from sync drags
        /// </summary>
        public void CheckAbort()
        {
            ExcelApp.CheckAbort();
        }

        /// <summary>
        /// Finds FDSFormulas in the specific workbook or the active workbook
        /// </summary>
        /// <param name="performAction">Function that takes in a range as a parameter</param>
        /// <param name="findParams">Parameters to use in search</param>
        /// <param name="volatileCodeCheck">If true, performs volatile code check after finding FDS formulas in workbook</param>
        public void FindFDSFormulas(RangeFoundAction performAction, FormulaFindParams findParams, bool volatileCodeCheck = false)
        {
            if (null == findParams)
            {
                Log.Error("Cannot find FDS formulas due to invalid formula find parameters");
                return;
            }

            // Errors from the base class are rethrown inside this scope instead of only being
            // logged.
            using (new UnsafeExcel())
            {
                // if user selected something, then: get current worksheet only
                if (UserSelectionExists)
                {
                    if (null == SelectedRange) return;
                    // One slot per sheet, indexed by Index - 1 as elsewhere in this class.
                    _fdsRanges = new Range[SheetsInActiveWorkbook.Count];

                    XlSearchOrder searchOrder = ConvertSearchOrder(WorkbookSearchOrder);

                    WorksheetsWithFDSCodesFound = new List<Worksheet>();

                    foreach (var worksheet in GetNonCacheWorksheets(UserSelectedSheets))
                    {
                        if (CancelRequested) return;
                        worksheet.Activate();
                        // Only the part of the selection that lies within the used area is
                        // searched, on each grouped sheet in turn.
                        FindResults findResults = FindFormulasInRange(findParams, RangeInUse(SelectedRange), performAction, searchOrder, null, UserSelectionExists);
                        _fdsRanges[worksheet.Index - 1] = findResults.CodesFound;
                        FDSCodesFound += findResults.CodeCount;

                        if (findResults.CodeCount > 0)
                        {
                            WorksheetsWithFDSCodesFound.Add(worksheet as Worksheet); // should not be null
                        }
                    }
                }
                else
                {
                    _fdsRanges = FindFDSFormulasInActiveWb(performAction, findParams);
                }
            }

            if (volatileCodeCheck)
            {
                VolatileCodeDetected = FdsPrecedentContainsVolatileCode();
            }
        }

        /// <summary>
        /// Finds FDSFormulas in currently selected range
        /// </summary>
        /// <param name="performAction">Function that takes in a range as a parameter</param>
        /// <param name="findParams">Parameters to use in search</param>
        public void FindFDSFormulasInActiveRange(RangeFoundAction performAction, FormulaFindParams findParams)
        {
            using (new UnsafeExcel())
            {
                dynamic activeWorksheet = ActiveWorksheet;

                if (null == SelectedRange || null == activeWorksheet) return;

                _fdsRanges = new Range[SheetsInActiveWorkbook.Count];

                WorksheetsWithFDSCodesFound = new List<Worksheet>();

                FindResults findResults = FindFormulasInRange(findParams, RangeInUse(SelectedRange), performAction, ConvertSearchOrder(WorkbookSearchOrder), null, true);
                _fdsRanges[activeWorksheet.Index - 1] = findResults.CodesFound;
                FDSCodesFound += findResults.CodeCount;

                if (findResults.CodeCount > 0)
                {
                    WorksheetsWithFDSCodesFound.Add(activeWorksheet);
                }
            }
        }

        /// <summary>
        /// Finds FDSFormulas in the active workbook
        /// </summary>
        /// <param name="performAction">Function that takes in a range as a parameter</param>
        /// <param name="findParams">Parameters to use in search</param>
        /// <returns>Ranges in each sheet that contain FDS formulas</returns>
        private Range[] FindFDSFormulasInActiveWb(RangeFoundAction performAction, FormulaFindParams findParams)
        {
            Sheets worksheets = SheetsInActiveWorkbook;
            var fdsRanges = new Range[worksheets.Count];

            Constants.SearchOrderSetting workbookSearchOrder = WorkbookSearchOrder;
            XlSearchOrder searchOrder = ConvertSearchOrder(workbookSearchOrder);
            Log.Info("Finding formulas with search order " + searchOrder);
            var arrayCount = new Dictionary<string, ArrayDimensions>();

            WorksheetsWithFDSCodesFound = new List<Worksheet>();

            foreach (var worksheet in GetNonCacheWorksheets(worksheets))
            {
                if (CancelRequested) return null;
                FindResults findResults = FindFormulasInRange(findParams, worksheet.UsedRange, performAction, searchOrder, arrayCount, false);
                fdsRanges[worksheet.Index - 1] = findResults.CodesFound;
                FDSCodesFound += findResults.CodeCount;

                if (findResults.CodeCount > 0)
                {
                    WorksheetsWithFDSCodesFound.Add(worksheet as Worksheet); // should not be null
                }
            }

            // The search order is only recalculated when the workbook is not pinned to AlwaysRows
            // or AlwaysColumns.
            if (findParams.ShouldSetSearchOrder && workbookSearchOrder != Constants.SearchOrderSetting.AlwaysRows &&
                workbookSearchOrder != Constants.SearchOrderSetting.AlwaysColumns)
            {
                SetSearchOrder(arrayCount);
            }

            // A cancelled search returns null so that callers do not act on partial results.
            if (!CancelRequested)
            {
                return fdsRanges;
            }
            return null;
        }

        /// <summary>
        /// Searches the active workbook for uncalculated FDS formulas
        /// </summary>
        /// <returns>Whether or not the workbook contains an uncalcualted formula</returns>
        public bool ActiveWbContainsUncalculatedFdsFormula()
        {
            // A "#Calc" string in a cell value marks a formula that has not been calculated yet.
            return GetNonCacheWorksheets(SheetsInActiveWorkbook).Any(ws => ws.UsedRange.ContainsString("#Calc", XlFindLookIn.xlValues, XlSearchOrder.xlByColumns));
        }

        /// <summary>
        /// Converts search order setting to xlSearchOrder
        /// </summary>
        /// <param name="searchOrderSetting">Current search order setting</param>
        /// <returns>Corresponding xlSearchOrder</returns>
        private static XlSearchOrder ConvertSearchOrder(Constants.SearchOrderSetting searchOrderSetting)
        {
            switch (searchOrderSetting)
            {
                case Constants.SearchOrderSetting.Columns:
                case Constants.SearchOrderSetting.AlwaysColumns:
                    return XlSearchOrder.xlByColumns;
                default:
                    return XlSearchOrder.xlByRows;
            }
        }

        /// <summary>
        /// Sets workbook search order since Excel notoriously crashes
        /// If there are an equal number of vertical and horizontal arrays, defaults to By Columns
        /// </summary>
        /// <param name="arrayCount">number of array dimensions</param>
        private void SetSearchOrder(Dictionary<string, ArrayDimensions> arrayCount)
        {
            int cellCountForRowWiseSearch = 0;
            int cellCountForColWiseSearch = 0;

            foreach (var dimensions in arrayCount)
            {
                var numRows = dimensions.Value.RowCount;
                var numCols = dimensions.Value.ColCount;
                var numCells = numRows * numCols;

                // A wider-than-tall array counts toward a row-wise search, and anything else
                // counts toward column-wise. Example: 1x5 adds 5 to rows and 4x2 adds 8 to
                // columns, so Columns wins. A tie also picks Columns.
                if (numRows < numCols)
                {
                    cellCountForRowWiseSearch += numCells;
                }
                else
                {
                    cellCountForColWiseSearch += numCells;
                }
            }

            WorkbookSearchOrder = cellCountForRowWiseSearch > cellCountForColWiseSearch ? Constants.SearchOrderSetting.Rows : Constants.SearchOrderSetting.Columns;
            Log.Info(@"Setting workbook search order to be " + WorkbookSearchOrder + " based on [CellCountForRowWise,CellCountForRowWise] = [" + cellCountForRowWiseSearch + "," + cellCountForColWiseSearch + "]");
        }

        /// <summary>
        /// Returns true if the active workbook has a cache sheet
        /// </summary>
        /// <returns>True if the active workbook has a cache sheet, false otherwise</returns>
        public bool ActiveWrkBkHasCacheSheet()
        {
            return -1 != GetCacheSheetIndex(ActiveWorkbook);
        }

        /// <summary>
        /// Returns true if the active workbook has an xml cache part
        /// </summary>
        /// <returns>True if the active workbook has an xml cache part, false otherwise</returns>
        public bool ActiveWbkHasXmlCache()
        {
            return (ActiveWorkbook != null) && (ActiveWorkbook.CustomXMLParts.SelectByNamespace("urn:fdsformulacache").Count > 0);
        }

        /// <summary>
        /// Returns true if the active workbook has either type of cache.
        /// </summary>
        /// <returns>True if the active workbook has a cache, false otherwise.</returns>
        public bool ActiveWbkHasCache()
        {
            return ActiveWbkHasXmlCache() || ActiveWrkBkHasCacheSheet();
        }

        /// <summary>
        /// Gets the cache sheet index in the given workbook
        /// </summary>
        /// <param name="wb">the workbook that will be inspected for the cache sheet</param>
        /// <returns>Returns -1 if not found</returns>
        private static int GetCacheSheetIndex(Workbook wb)
        {
            if (wb == null) return -1;
            dynamic sheets = wb.Sheets;
            for (int index = 1; index <= sheets.Count; index++)
            {
                // Chart sheets fail the cast and are skipped, but they still count toward the
                // index, so the index returned matches wb.Sheets.
                dynamic worksheet = sheets[index] as Worksheet;
                if (worksheet != null && worksheet.Name.Equals("__FDSCACHE__"))
                {
                    return index;
                }
            }

            return -1;
        }

        /// <summary>
        /// Deletes cache sheet in the specfied Workbook
        /// </summary>
        /// <param name="wb">the workbook that will be inspected for the cache sheet</param>
        /// <returns>True if deleted. False if no cache sheet exists or there's an error deleting the cache sheet</returns>
        public bool DeleteCacheSheet(Workbook wb)
        {
            if (wb == null)
            {
                Log.Info("Aborted DeleteCacheSheet - no workbook reference passed in");
                return false;
            }

            int index = GetCacheSheetIndex(wb);
            if (index == -1)
            {
                // The missing-sheet log is skipped when the XML cache is on, because no sheet is
                // expected then.
                if (!IsXmlCacheEnabled)
                {
                    Log.Info("Aborted DeleteCacheSheet - no cache sheet exists");
                }
                return false;
            }

            dynamic cacheSheet = wb.Sheets[index] as Worksheet;
            if (cacheSheet == null)
            {
                if (!IsXmlCacheEnabled)
                {
                    Log.Info("Aborted DeleteCacheSheet - cannot retrieve cache sheet");
                }
                return false;
            }

            if (wb.ProtectStructure)
            {
                Log.Warn("Aborted DeleteCacheSheet because the workbook \"" + wb.Name + "\" is protected");
                CustomDialog.ShowError(P.Resources.ProtectedWorkbookDeleteCacheErrMsg);
                return false;
            }
            if (cacheSheet.ProtectContents)
            {
                Log.Warn("Aborted DeleteCacheSheet because the cache sheet is protected in workbook \"" + wb.Name + "\"");
                CustomDialog.ShowError(P.Resources.ProtectedSheetDeleteCacheErrMsg);
                return false;
            }
            if (wb.MultiUserEditing)
            {
                Log.Warn("Aborted DeleteCacheSheet because the workbook \"" + wb.Name + "\" is open in shared mode");
                CustomDialog.ShowError(P.Resources.MultiUserDeleteCacheErrMsg);
                return false;
            }

            // The sheet is made visible before deletion, since the cache sheet is normally very
            // hidden.
            cacheSheet.Activate();
            cacheSheet.Visible = XlSheetVisibility.xlSheetVisible;

            // Alerts are turned off to suppress Excel's delete confirmation prompt.
            using (new ExcelDisableDisplayAlerts(this))
            {
                cacheSheet.Delete();
            }

            return true;
        }

        /// <summary>
        /// Returns a cache sheet. The returned worksheet, if successful, will be blank
        /// and will be ready for its cache contents.
        /// </summary>
        /// <returns>The cache sheet</returns>
        public static _Worksheet GetBlankCacheSheet(Workbook wb)
        {
            if (wb == null) return null;

            if (wb.ProtectStructure)
            {
                Log.Warn("Aborted GetBlankCacheSheet because the workbook " + wb.Name + " is protected");
                return null;
            }

            _Worksheet cacheSheet = null;
            int cacheIndex = MakeSureCacheSheetExists(wb);
            if (-1 != cacheIndex)
            {
                cacheSheet = wb.Sheets[cacheIndex] as _Worksheet;
                if (null != cacheSheet)
                {
                    if (cacheSheet.ProtectContents)
                    {
                        Log.Warn("Aborted GetBlankCacheSheet because the cache sheet is protected in workbook \"" + wb.Name + "\"");
                        CustomDialog.ShowError(P.Resources.ProtectedSheetWriteCacheErrMsg);
                        return null;
                    }

                    cacheSheet.Activate();
                    // The sheet is shown only while it is being cleared, then set back to very
                    // hidden so it stays out of the sheet tabs.
                    cacheSheet.Visible = XlSheetVisibility.xlSheetVisible;
                    cacheSheet.UsedRange.ClearComments();
                    cacheSheet.UsedRange.ClearContents();
                    cacheSheet.Visible = XlSheetVisibility.xlSheetVeryHidden;
                }
            }
            else
            {
                Log.Error("Unable to add a cache sheet");
            }

            return cacheSheet;
        }

        /// <summary>
        /// Log a diagnostic message about the XML cache
        /// </summary>
        /// <param name="text">message to log</param>
        public static void LogXmlCacheDiagnostics(string text)
        {
            if (IsXmlCacheDiagnosticEnabled)
            {
                Log.Info($"***************{text}***************");
            }
        }

        /// <summary>
        /// Writes the formula results to an XmlPart in the given workbook,
        /// and to a cache sheet too when the XML cache is not enabled
        /// </summary>
        /// <param name="wb">The workbook whose cache is being written to</param>
        /// <param name="resultData">A dictionary of the cache results</param>
        public void WriteToCache(Workbook wb, Dictionary<string, object> resultData)
        {
            // ScreenUpdating is read before the cache write and set back to true afterwards if it
            // was on before.
            bool currentScreenUpdating = ScreenUpdating;

            try
            {
                if (wb == null || resultData == null || resultData.Count == 0)
                {
                    return;
                }
                CacheMetrics xmlWriteResult = WriteToXmlCache(wb, resultData);
                LogXmlCacheDiagnostics("Wrote to the XML cache");

                // The sheet cache is still written when the XML cache is not enabled, so both
                // caches stay available for the comparison in ReadCache.
                if (!IsXmlCacheEnabled)
                {
                    CacheMetrics sheetWriteResult = default(CacheMetrics);
                    sheetWriteResult = WriteToCacheSheet(wb, resultData);
                    LogXmlCacheDiagnostics("Wrote to the cache sheet");

                    LogCacheMetrics(CacheOperation.Write, xmlWriteResult, sheetWriteResult, resultData.Count);
                }
            }
            catch (Exception ex)
            {
                Log.Error("Unable to write cache", ex);
            }
            finally
            {
                if (currentScreenUpdating)
                {
                    ScreenUpdating = true;
                }
            }
        }

        /// <summary>
        /// Log telemetry data about the cache operation (read/write)
        /// Logs a Usage event and an info message
        /// </summary>
        private static void LogCacheMetrics(CacheOperation operation, CacheMetrics xmlCacheResult, CacheMetrics sheetCacheResult, int formulaCount)
        {
            try
            {
                // Log Operational Intelligence
                var opIntelJSON = new
                {
                    formulaCount,
                    xmlCache = xmlCacheResult,
                    sheetCache = sheetCacheResult
                };
                var serializedJSONOpIntMessage = JsonConvert.SerializeObject(opIntelJSON);
                var opIntelProperties = new Dictionary<string, string>
                {
                    { @"leo", $"@JSON:{serializedJSONOpIntMessage}" }
                };
                opIntelProperties.Add(@"cacheMetricType", operation.ToString());

                // Log Usage
                Log.Usage(@"Leo.CacheMetric", opIntelProperties);

#pragma warning disable FSIPD08_RELEASE
                Log.Info($"Cache {operation.ToString()} of {formulaCount} formulas.  Sheet cache: {sheetCacheResult.Size} chars in {sheetCacheResult.TimeInMs}ms.  " +
                         $"XML cache: {xmlCacheResult.Size} chars in {xmlCacheResult.TimeInMs}ms.");
#pragma warning restore FSIPD08_RELEASE
            }
            catch (Exception ex)
            {
                Log.Error("Error logging cache metrics for XML cache and cache sheet", ex);
            }
        }

        /// <summary>
        /// Delete all old cache XML parts.
        /// </summary>
        /// <param name="wb">The workbook for which the XML cache is deleted</param>
        /// <returns>False if no workbook was given, true otherwise</returns>
        public static bool DeleteXmlCache(Workbook wb)
        {
            if (wb == null)
            {
                Log.Info("Aborted DeleteXmlCache - no workbook reference passed in");
                return false;
            }

            CustomXMLParts oldCaches = wb.CustomXMLParts.SelectByNamespace("urn:fdsformulacache");
            if (oldCaches.Count == 0)
            {
                Log.Info("DeleteXmlCache - no XML cache present in the workbook");
                return true;
            }

            Log.Debug($"Found {oldCaches.Count} old cache(s)");
            // Iterate the Xml part collection from the end
            for (var i = oldCaches.Count; i >= 1; i--)
            {
                // Built-in parts cannot be deleted, so they are skipped.
                if (null != oldCaches[i] && !oldCaches[i].BuiltIn)
                {
                    oldCaches[i].Delete();
                }
            }
            return true;
        }

        /// <summary>
        /// Will write the found data (string to string) to an XML cache part on the given workbook
        /// This will never throw an error.  The returned metrics carry an error message if saving to the cache failed
        /// </summary>
        /// <param name="formulaCache">This is a string to string cache of all of the found FDS formulas.  The first string is the properly ordered arguments to the FDS formula (not including the date parameters).  The second string is the calculated value of the FDS formula</param>
        /// <param name="wb">The workbook whose XML cache is being written to</param>
        /// <returns>Timing and size of the write</returns>
        private CacheMetrics WriteToXmlCache(Workbook wb, Dictionary<string, object> formulaCache)
        {
            int stringSize = 0;
            try
            {
                Stopwatch timer = Stopwatch.StartNew();

                // Old parts are removed first so that a later read finds at most one part; the
                // reader discards everything when more than one exists.
                if (!DeleteXmlCache(wb))
                {
                    return new CacheMetrics(0, stringSize, "WriteToXmlCache - cannot successfully delete XML cache(s) prior to writing.");
                }

                var timestamp = OfficeUtilities.GetUnixTimestamp();
                string output = BuildXmlCacheDoc(formulaCache, timestamp);

                stringSize = output.Length;
                Log.Debug($"Writing {stringSize} chars to XML cache");
                wb.CustomXMLParts.Add(output);

                timer.Stop();
                return new CacheMetrics(timer.ElapsedMilliseconds, stringSize);
            }
            catch (Exception e)
            {
                Log.Error("#xmlCache XML cache write failed", e);
                return new CacheMetrics(0, stringSize, e.Message);
            }
        }

        /// <summary>
        /// This will create the XML cache document (a la a string) from a C# dictionary.  It will do so as follows:
        ///  - SerializeCache will be called to convert the dictionary to a JSON object
        ///  - The document will then be constructed as follows:
        ///     - <FdsFormulaCache xmlns="urn:fdsformulacache" version="2" timestamp="UNIX TIMESTAMP">
        ///     - <![CDATA[ THE JSON OBJECT ]]></FdsFormulaCache>
        ///     - We place the JSON object inside an XML CDATA so that the string is interpretted literally.  This way we don't have to worry about characters that are special in XML
        /// </summary>
        /// <returns>The string representing the cache document</returns>
        internal static string BuildXmlCacheDoc(Dictionary<string, Object> formulaCache, long timestamp)
        {
            string cacheJson = SerializeCache(formulaCache);

            // Constructing an XML document with CDATA section
            // We want to place the JSON inside an XML CDATA so that the string is interpretted literally.  This way we don't have to worry about characters that are special in XML/HTML
            // However, the JSON could, itself, have the CDATA close tag "]]>".  This would throw us off when the document gets written and read back
            // So we have to convert "]]>" to something that shouldn't exist in JSON: "--CDATA-TERM--" -- on the input side (write the cache method),
            //   and "--CDATA-TERM--" to "]]>" on the output size (read the cache method)
            if (cacheJson.Contains("]]>"))
            {
                cacheJson = cacheJson.Replace("]]>", "--CDATA-TERM--");
            }

            string output = @"<FdsFormulaCache xmlns=""" + "urn:fdsformulacache" + @""" version=""" + 2 + @""" timestamp=""" + timestamp + @""">" +
                "<![CDATA[" + cacheJson + "]]></FdsFormulaCache>";

            return output;
        }

        /// <summary>
        /// This will serialize the formula cache into a JSON object
        /// We should be able to read this back in and get the same formula cache object when we read in the XML cache part
        /// </summary>
        /// <param name="formulaCache">The formula cache dictionary</param>
        /// <returns>The JSON string representing the formula cache</returns>
        internal static string SerializeCache(Dictionary<string, Object> formulaCache)
        {
            return JsonConvert.SerializeObject(formulaCache, new ErrorWrapperToStringConverter());
        }

        /// <summary>
        /// Writes the cache as comments of the cache sheet, split into chunks down rows and then across columns
        /// </summary>
        /// <param name="wb">The workbook in which to write the cache sheet</param>
        /// <param name="resultData">cache to write to cache</param>
        /// <returns>Timing and size of the write</returns>
        private CacheMetrics WriteToCacheSheet(Workbook wb, Dictionary<string, Object> resultData)
        {
            int stringSize = 0;
            Stopwatch timer = new Stopwatch();

            try
            {
                // verify workbook is created and make sure it is not protected
                if (wb.ProtectStructure)
                {
                    Log.Warn("Aborted WriteToCacheSheet because the workbook " + wb.Name + " is protected");
                    CustomDialog.ShowError(P.Resources.ProtectedWorkbookSaveCacheErrMsg);
                    return default(CacheMetrics);
                }

                timer.Start();

                object currentWS = ActiveSheet;
                string xmlResult = CacheSheetXMLSchema.SerializeData(resultData, OfficeUtilities.GetUnixTimestamp());
                stringSize = xmlResult.Length;
                _Worksheet targetWS = GetBlankCacheSheet(wb);

                if (null == targetWS)
                {
                    return default(CacheMetrics);
                }

                var rowCount = 1;
                // The reader checks this exact sentence in B1 before it trusts the comments, so
                // the text must stay identical in both places.
                targetWS.Range["B1"].Value2 = @"This sheet contains BelreVo XML data for use with this workbook's =FDS codes.  Modifying the worksheet's contents may damage the workbook's =FDS functionality.";
                Range range = targetWS.Range["A1"];

                var rows = 1;
                var columns = 1;
                // Full MaxCommentLen chunks are written while at least that many characters remain
                // after the offset. The loop exits with the remainder, which can be empty, for the
                // final comment below.
                while (rowCount <= xmlResult.Length - MaxCommentLen)
                {
                    // Each chunk is taken starting at the running offset, which begins at 1, so
                    // the first character of the serialized XML is never written to any comment.
                    range.AddComment(xmlResult.Substring(rowCount, MaxCommentLen));
                    rowCount += MaxCommentLen;
                    // The post-increment compares the count before it grows. A column therefore
                    // holds MaxRows comments before the next one starts at row 1 of the column to
                    // the right, and the reader repeats the same walk.
                    if (rows++ < MaxRows)
                    {
                        range = range.Offset[1];
                    }
                    else
                    {
                        range = targetWS.Range["A1"].Offset[0, columns++];
                        rows = 1;
                    }
                }

                // The last chunk always gets a comment, even when it is empty, so a cell with a
                // comment always marks the end of the data for the reader.
                range.AddComment(xmlResult.Substring(rowCount, xmlResult.Length - rowCount));
                ActivateSheet(currentWS);
                timer.Stop();
                return new CacheMetrics(timer.ElapsedMilliseconds, stringSize);
            }
            catch (Exception e)
            {
                Log.Error("Unable to write cache sheet", e);
                return new CacheMetrics(timer.ElapsedMilliseconds, stringSize, e.Message);
            }
        }

        /// <summary>
        /// Checks if cache sheet exists and if it is not the very first sheet
        /// If it exists and is not the very first sheet, we move it to the front of the workbook
        /// If it does not exist, we create it as the first sheet in the workbook.
        /// </summary>
        /// <param name="wb">The workbook where we want to make sure a cache sheet exists</param>
        /// <returns>Sheet index if sheet exists. -1 if failed.</returns>
        public static int MakeSureCacheSheetExists(Workbook wb)
        {
            if (wb == null) return -1;

            int cacheIndex = GetCacheSheetIndex(wb);
            dynamic ws;
            dynamic sheets = wb.Sheets;
            if (cacheIndex != -1)
            {
                // Move it to the front if not already
                if (cacheIndex != 1)
                {
                    ws = sheets[cacheIndex] as Worksheet;
                    if (ws != null)
                    {
                        // The sheet is shown before the move and set back to very hidden
                        // afterwards. Its index is then read again, because the move changes it.
                        ws.Visible = XlSheetVisibility.xlSheetHidden;
                        ws.Move(sheets[1]);
                        ws.Visible = XlSheetVisibility.xlSheetVeryHidden;
                    }

                    cacheIndex = GetCacheSheetIndex(wb);
                }

                return cacheIndex;
            }

            if (wb.ProtectStructure)
            {
                Log.Error("Unable to create cache sheet due to workbook protection");
                return -1;
            }

            int oldSheetCount = sheets.Count;
            ws = sheets.Add(sheets[1], Type.Missing, Type.Missing, XlSheetType.xlWorksheet);
            // The sheet count is compared to confirm that Add really inserted a sheet.
            if (oldSheetCount + 1 != sheets.Count)
            {
                // nothing new added; something bad happened with adding a sheet
                return -1;
            }

            if (ws == null) return -1;
            ws.Name = "__FDSCACHE__";
            ws.Visible = XlSheetVisibility.xlSheetVeryHidden;

            // The new sheet is inserted before sheet 1, so its index is always 1.
            return 1;
        }

        /// <summary>
        /// Reads the cache from the active worksheet or an XML part
        /// On error, will return null.  On "doesn't exist" (not error), it will also return null
        /// </summary>
        /// <param name="wb">The workbook to read the cache from</param>
        /// <returns>A string to string dictionary of the cash</returns>
        public Dictionary<string, Object> ReadCache(Workbook wb)
        {
            try
            {
                if (wb == null)
                {
                    return null;
                }

                if (IsXmlCacheEnabled)
                {
                    LogXmlCacheDiagnostics("Reading from the XML cache");
                    return GetXmlCacheAndTimings(wb).CacheDict;
                }

                LogXmlCacheDiagnostics("Reading from the cache sheet");
                CacheResults sheetCacheResults = GetSheetCacheAndTimings(wb);
                // The XML cache is read only to compare and log against the sheet cache here. Its
                // failure must not affect the sheet result that is returned.
                try
                {
                    ShadowCompare(GetXmlCacheAndTimings(wb), sheetCacheResults);
                }
                catch (Exception ex)
                {
                    Log.Error("Error occurred while trying to compare the XML cache to the cache sheet", ex);
                }
                return sheetCacheResults.CacheDict;
            }
            catch (Exception ex)
            {
                Log.Error("Unable to read cache", ex);
                return null;
            }
        }

        /// <summary>
        /// Retrieve the XML cache and timings
        /// </summary>
        /// <param name="wb">The workbook</param>
        private static CacheResults GetXmlCacheAndTimings(Workbook wb)
        {
            var cacheResults = default(CacheResults);

            try
            {
                Stopwatch timer = Stopwatch.StartNew();

                CustomXMLParts xmlParts = wb.CustomXMLParts.SelectByNamespace("urn:fdsformulacache");
                if (xmlParts.Count == 0)
                {
                    // This is normal if FDS is calculated but there's no cache
                    return new CacheResults();
                }

                // Several cache parts make it unclear which one is current, so all of them are
                // removed and the read counts as having no cache.
                if (xmlParts.Count > 1)
                {
                    Log.Error("More than one XML cache is present. Ignoring the XML cache");
                    DeleteXmlCache(wb);
                    return new CacheResults();
                }

                string xmlPartText = xmlParts[1].XML;
                var xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(xmlPartText);

                var versionFromPart = GetVersionFromXmlPart(xmlDoc);
                // Only version 2 parts are read; a part with a missing or unparsable version
                // attribute reads as 0 and is ignored here.
                if (versionFromPart != 2)
                {
                    Log.Warn($"Invalid XML version={versionFromPart}. Expected version={2}");
                    return new CacheResults();
                }

                string formulasJsonString = GetFormulaJsonFromXml(xmlDoc);

                cacheResults.CacheDict = GetFormulaCacheFromJson(formulasJsonString);

                var timeInMs = timer.ElapsedMilliseconds;
                cacheResults.Metrics = new CacheMetrics(timeInMs, xmlPartText.Length);
                return cacheResults;
            }
            catch (Exception ex)
            {
                Log.Error("Unable to read XML cache", ex);
                return cacheResults;
            }
        }

        /// <summary>
        /// Retrieve the cache sheet and timings
        /// </summary>
        /// <param name="wb">The workbook</param>
        private static CacheResults GetSheetCacheAndTimings(Workbook wb)
        {
            var cacheResults = default(CacheResults);

            try
            {
                Stopwatch timer = Stopwatch.StartNew();

                // Make sure cache sheet exists
                int cacheIndex = GetCacheSheetIndex(wb);
                if (cacheIndex == -1)
                {
                    return cacheResults;
                }

                _Worksheet cacheSheet = wb.Sheets[cacheIndex] as _Worksheet;
                if (cacheSheet == null)
                {
                    return cacheResults;
                }

                string value = cacheSheet.Range["B1"].Value2 as string;
                // The sheet is only treated as a cache when B1 holds the exact marker sentence
                // written by WriteToCacheSheet. Any other content yields an empty result instead
                // of parsing unknown comments.
                if (!@"This sheet contains BelreVo XML data for use with this workbook's =FDS codes.  Modifying the worksheet's contents may damage the workbook's =FDS functionality.".Equals(value))
                {
                    return cacheResults;
                }

                Range range = cacheSheet.Range["A1"];

                int rows = 1;
                int columns = 1;

                StringBuilder fullComment = new StringBuilder();

                // Reading stops at the first cell without a comment, so the walk must match the
                // writer exactly: down column A for MaxRows cells, then back to row 1 of the next
                // column. Changing the layout on one side without the other truncates the cache
                // silently.
                while (range.Comment != null)
                {
                    fullComment.Append(range.Comment.Text());
                    if (rows++ < MaxRows)
                    {
                        range = range.Offset[1];
                    }
                    else
                    {
                        range = cacheSheet.Range[@"A1"].Offset[0, columns++];
                        rows = 1;
                    }
                }

                CacheSheetXMLSchema sheetCache = null;
                Dictionary<string, Object> cacheDict = CacheSheetXMLSchema.DeserializeData(fullComment.ToString(), out sheetCache);
                cacheResults.CacheDict = cacheDict;

                var timeInMs = timer.ElapsedMilliseconds;
                var bytes = fullComment.Length;
                var metrics = new CacheMetrics(timeInMs, bytes);
                cacheResults.Metrics = metrics;

                return cacheResults;
            }
            catch (Exception e)
            {
                Log.Error("Unable to read cache sheet", e);
                return cacheResults;
            }
        }

        /// <summary>
        /// Run metrics to determine how cache quality/speed behave when using the new XML part cache
        /// vs the existing cache sheet cache
        /// </summary>
        /// <param name="xmlCacheResults">Cache results from the XML part cache</param>
        /// <param name="sheetCacheResults">Cache results from the cache sheet</param>
        private static void ShadowCompare(CacheResults xmlCacheResults, CacheResults sheetCacheResults)
        {
            try
            {
#pragma warning disable FSIPD08_RELEASE
                if (xmlCacheResults.CacheDict != null && sheetCacheResults.CacheDict != null)
                {
                    // The count follows whichever cache is active for reads, and an empty active
                    // cache skips the telemetry entirely.
                    int cacheCount = IsXmlCacheEnabled ? xmlCacheResults.CacheDict.Count : sheetCacheResults.CacheDict.Count; // if there are any cached formulas, log and report
                    if (cacheCount == 0)
                    {
                        return;
                    }
                    LogCacheMetrics(CacheOperation.Read, xmlCacheResults.Metrics, sheetCacheResults.Metrics, cacheCount);

                    Dictionary<string, string> analyticsProperties = H.GenerateCompareResultParams(H.CompareCaches(sheetCacheResults.CacheDict, xmlCacheResults.CacheDict));
                    Log.Usage(@"Leo.CacheMetric", analyticsProperties);

                    LogXmlCacheDiagnostics("Ran Shadow Compare between sheet cache and XML cache");
                }
#pragma warning restore FSIPD08_RELEASE
            }
            catch (Exception ex)
            {
                Log.Error("#shadowcache Error logging cache metrics for the XML cache and cache sheet", ex);
            }
        }

        /// <summary>
        /// Get the timestamp from the xml part
        /// </summary>
        /// <param name="xmlDoc">XML Document containing the part</param>
        /// <returns>long timestamp</returns>
        internal static long GetTimestampFromXmlPart(XmlDocument xmlDoc)
        {
            long ts;
            // FirstChild is expected to be the root element. A missing or unparsable attribute
            // gives 0.
            if (!long.TryParse(xmlDoc.FirstChild.Attributes[@"timestamp"]?.Value, out ts))
            {
                return 0;
            }
            return ts;
        }

        /// <summary>
        /// Get the version from the XML part
        /// </summary>
        /// <param name="xmlDoc">The XML Document</param>
        /// <returns>version as int</returns>
        internal static int GetVersionFromXmlPart(XmlDocument xmlDoc)
        {
            int ver;
            if (!int.TryParse(xmlDoc.FirstChild.Attributes[@"version"]?.Value, out ver))
            {
                return 0;
            }
            return ver;
        }

        /// <summary>
        /// Retrieve the formula json from an xml part
        /// </summary>
        /// <param name="xmlDoc">The XML document to look in</param>
        /// <returns>the JSON formula</returns>
        internal static string GetFormulaJsonFromXml(XmlDocument xmlDoc)
        {
            // This relies on the document shape built by BuildXmlCacheDoc: the root element comes
            // first and its only child is the CDATA node.
            string formulasJson = xmlDoc.FirstChild.FirstChild.Value;

            // The inverse of the escaping in BuildXmlCacheDoc. A value that itself contained the
            // marker text before writing would also be turned into "]]>" here.
            if (!formulasJson.Contains("--CDATA-TERM--"))
            {
                return formulasJson;
            }

            // Convert back from our internal custom XML CDATA terminator
            return formulasJson.Replace("--CDATA-TERM--", "]]>");
        }

        /// <summary>
        /// Deserialize the formula cache from a JSON object.  This is a string to string dictionary
        /// </summary>
        /// <param name="json">The JSON string</param>
        /// <returns>The cache dictionary</returns>
        internal static Dictionary<string, object> GetFormulaCacheFromJson(string json)
        {
            return JsonConvert.DeserializeObject<Dictionary<string, Object>>(json, new FormulaCacheDeserializer());
        }

        /// <summary>
        /// Return all worksheets within a Sheets object excluding the cache sheet
        /// </summary>
        /// <param name="sheets">Collection of sheets/worksheets</param>
        /// <returns><see cref="IEnumerable"/> of worksheets</returns>
        public static IEnumerable<_Worksheet> GetNonCacheWorksheets(Sheets sheets)
        {
            return GetWorksheets(sheets).Cast<_Worksheet>().Where(worksheet => !worksheet.Name.Equals("__FDSCACHE__"));
        }

        /// <summary>
        /// Return all visible worksheets within a Sheets object
        /// </summary>
        /// <param name="sheets">Collection of sheets/worksheets</param>
        /// <returns><see cref="IEnumerable"/> of worksheets</returns>
        public static IEnumerable<_Worksheet> GetVisibleWorksheets(Sheets sheets)
        {
            return GetWorksheets(sheets).Cast<_Worksheet>().Where(worksheet => worksheet.Visible == XlSheetVisibility.xlSheetVisible);
        }

        /// <summary>
        /// Searches the active workbook for any volatile formula.
        /// </summary>
        /// <returns>True if active workbook contains a volatile formula</returns>
        public bool ActiveWbContainsVolatileCode()
        {
            return GetNonCacheWorksheets(SheetsInActiveWorkbook).Any(ws => !ws.ProtectContents && ContainsVolatileCode(ws.UsedRange));
        }

        private static bool ContainsVolatileCode(Range searchRange)
        {
            if (searchRange == null) return false;

            if (searchRange.IsSingleCell())
            {
                if (!searchRange.SafeHasFormula())
                    return false;

                var formula = searchRange.GetFirstCell().SafeGetFormula();
                // Matching is a plain substring check on the formula text against each volatile
                // key.
                return VolatileCodes.Keys.Any(formula.Contains);
            }

            var formulaRange = searchRange.GetSpecialCells(XlCellType.xlCellTypeFormulas);
            return VolatileCodes.Keys.Any(volatileCode => formulaRange.ContainsString(volatileCode, XlFindLookIn.xlFormulas));
        }

        /// <summary>
        /// replaces all volatile codes on every tab in the active workbook with non volatile formulas
        /// </summary>
        public void ReplaceVolatileCodesInActiveWb()
        {
            foreach (var worksheet in GetNonCacheWorksheets(SheetsInActiveWorkbook))
            {
                if (worksheet.UsedRange.SafeHasFormula() && !worksheet.ProtectContents)
                {
                    var formulaRange = worksheet.UsedRange.GetSpecialCells(XlCellType.xlCellTypeFormulas);
                    foreach (var cell in VolatileCodes)
                    {
                        // The replacement formulas are written with commas, so each comma is
                        // swapped for Excel's current list separator before replacing.
                        string replacementFormula = cell.Value.Replace(",", Convert.ToString(ExcelApp.International[XlApplicationInternational.xlListSeparator]));
                        formulaRange.ReplaceString(cell.Key, replacementFormula);
                    }
                }
            }
        }

        private bool FdsPrecedentContainsVolatileCode()
        {
            // Only sheets without contents protection are checked, and only the precedents of the
            // found formula ranges are scanned.
            return _fdsRanges.Where(fdsRange => fdsRange != null).
                Select(fdsRange => new {fdsRange, ws = fdsRange.Parent as _Worksheet}).
                Where(a => !a.ws.ProtectContents && ContainsVolatileCode(a.fdsRange.SafeGetPrecedents())).
                Select(a => a.fdsRange).Any();
        }

        /// <summary>
        /// Marks a range that needs comments/links added
        /// </summary>
        /// <param name="caller">FDS caller</param>
        /// <param name="links">Audit data links from FDS</param>
        /// <param name="formulaIsTranspose">Whether the links need to be transposed</param>
        public void MarkRangeForNewHyperlink(Range caller, object links, bool formulaIsTranspose = false)
        {
            if (null != caller && null != links)
                _newAuditCells.Add(new AuditData(caller, links, formulaIsTranspose));
        }

        /// <summary>
        /// Checks if the given range had BelreVo hyperlinks or audit trail linkage
        /// These links need to get cleaned up before =FDS can ADD new links
        /// </summary>
        /// <param name="range">Worksheet cells</param>
        public void CheckOldAuditAndHyperlinksOnRange(Range range)
        {
            try
            {
                if (range.SafeHasArray())
                {
                    for (var row = 1; row <= range.Rows.Count; row++)
                    {
                        for (var col = 1; col <= range.Columns.Count; col++)
                        {
                            CheckOldAuditAndHyperlinksOnCell(range[row, col] as Range);
                        }
                    }
                }
                else
                {
                    CheckOldAuditAndHyperlinksOnCell(range);
                }
            }
            catch
            {
                // do nothing
            }
        }

        /// <summary>
        /// Checks if the given range had BelreVo hyperlinks or audit trail linkage
        /// These links need to get cleaned up before =FDS can ADD new links
        /// </summary>
        /// <param name="range">Worksheet cell</param>
        public void CheckOldAuditAndHyperlinksOnCell(Range range)
        {
            try
            {
                if (null == range) return;
                // This error title marks legacy audit data stored in validation.
                if ("DontRemoveTheErrorMessage".Equals(range.Validation.ErrorTitle))
                {
                    // Each cell is kept once even if several of its links match.
                    if (!_oldAuditCells.Contains(range))
                    {
                        _oldAuditCells.Add(range);
                    }
                    return;
                }

                Hyperlinks links = range.Hyperlinks;

                foreach (Hyperlink l in links)
                {
                    if (l.Address.ToLower().Contains("creator=belrevo"))
                    {
                        if (!_oldAuditCells.Contains(range))
                        {
                            _oldAuditCells.Add(range);
                        }
                        return;
                    }
                }
            }
            catch
            {
                // do nothing
            }
        }

        /// <summary>
        /// Removes all BelreVo hyperlinks and audit data
        /// These links need to be removed for new links to be added
        /// </summary>
        public void RemoveOldAuditAndHyperlinks()
        {
            try
            {
                foreach (Range range in _oldAuditCells)
                {
                    if (CancelRequested)
                    {
                        return;
                    }

                    if ("DontRemoveTheErrorMessage".Equals(range.Validation.ErrorTitle))
                    {
                        range.Validation.Delete();
                    }

                    foreach (Hyperlink l in range.Hyperlinks)
                    {
                        if (l.Address.ToLower().Contains("creator=belrevo"))
                        {
                            l.Delete();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Warn("Unable to clean previous BelreVo audit data", ex);
            }
        }

        /// <summary>
        /// Adds new hyperlinks
        /// </summary>
        public void AddNewHyperlinks()
        {
            foreach (AuditData data in _newAuditCells)
            {
                if (CancelRequested)
                {
                    return;
                }

                // No links are added to ranges next to a spilled array.
                if (HasAnySpilledRange(data.CallingRange))
                {
                    continue; // don't add hyperlink if spilled array exists
                }

                if (data.Links is object[,])
                {
                    object[,] links = data.Links as object[,];

                    if (data.IsTranspose)
                    {
                        links = Transpose(data.Links as object[,]);
                    }

                    for (int i = 0; i <= links.GetUpperBound(0); i++)
                    {
                        for (int j = 0; j <= links.GetUpperBound(1); j++)
                        {
                            if (CancelRequested)
                            {
                                return;
                            }

                            // Links beyond the calling range's size are dropped. The break only
                            // exits the inner column loop.
                            if (i + 1 > data.CallingRange.Rows.Count || j + 1 > data.CallingRange.Columns.Count)
                            {
                                break;
                            }

                            string link = links[i, j] as String;
                            if (null != link && !link.Equals(String.Empty))
                            {
                                data.CallingRange.Hyperlinks.Add(data.CallingRange[i + 1, j + 1], link, Type.Missing, P.Resources.HyperlinkTip, Type.Missing);
                            }
                        }
                    }
                }
                else if (data.Links is object[])
                {
                    object[] links = data.Links as object[];

                    for (int i = 0; i < links.Length; i++)
                    {
                        if (CancelRequested)
                        {
                            return;
                        }
                        // A 1-D list stops only when it is longer than both the rows and the
                        // columns. Each entry i goes to cell i+1 of the range.
                        if (i + 1 > data.CallingRange.Rows.Count && i + 1 > data.CallingRange.Columns.Count)
                        {
                            break;
                        }

                        string link = links[i] as String;
                        if (null != link && !link.Equals(String.Empty))
                        {
                            data.CallingRange.Hyperlinks.Add(data.CallingRange[i + 1, Type.Missing], link, Type.Missing, P.Resources.HyperlinkTip, Type.Missing);
                        }
                    }
                }
                else
                {
                    string link = data.Links as String;
                    if (null != link)
                    {
                        data.CallingRange.Hyperlinks.Add(data.CallingRange, link, Type.Missing, P.Resources.HyperlinkTip, Type.Missing);
                    }
                }
            }
        }

        public static object[,] Transpose(object[,] matrix)
        {
            if (null == matrix) return null;

            // w by h becomes h by w. For example, a 2x3 array becomes 3x2 with [j,i] = [i,j].
            int w = matrix.GetLength(0);
            int h = matrix.GetLength(1);
            object[,] transposeMatrix = new object[h, w];

            for (int i = 0; i < w; i++)
            {
                for (int j = 0; j < h; j++)
                {
                    transposeMatrix[j, i] = matrix[i, j];
                }
            }

            return transposeMatrix;
        }

        /// <summary>
        /// Apply hyperlink style to all =FDS hyperlinked cells
        /// </summary>
        public void ApplyHyperlinkStylesToBelreVoLinks()
        {
            ExcelStateSaver _excelStateSaver = null;
            try
            {
                _excelStateSaver = new ExcelStateSaver(this);

                Sheets worksheets = ActiveWorkbook.Worksheets;
                if (worksheets == null) return;

                Styles styles = ActiveWorkbook.Styles;

                foreach (_Worksheet worksheet in GetNonCacheWorksheets(worksheets))
                {
                    worksheet.Activate();
                    ApplyHyperlinkStyleForWorksheet(worksheet, styles);
                }
            }
            catch (Exception ex)
            {
                Log.Warn(@"Error in ApplyHyperlinkStylesToBelreVoLinks", ex);
            }
            finally
            {
                if (_excelStateSaver != null)
                {
                    _excelStateSaver.RestoreSavedState(this);
                }
            }
        }

        private void ApplyHyperlinkStyleForWorksheet(_Worksheet worksheet, Styles styles)
        {
            try
            {
                RangeUnioner unioner = new RangeUnioner(this);
                Style hyperlinkStyle = null;

                Range usedRange = worksheet.UsedRange;
                Hyperlinks hyperlinks = usedRange.Hyperlinks;

                for (long i = 1; i <= hyperlinks.Count; i++)
                {
                    dynamic currentHyperlink = hyperlinks[i];
                    string currentHyperlinkAddress = currentHyperlink.Address;

                    // only if it is a BelreVo hyperlink
                    if (currentHyperlinkAddress.Contains(@"creator=belrevo"))
                    {
                        unioner.Add(currentHyperlink.Range);
                        // The screen tip is set to the display_string value from the link address,
                        // lowercased, or to the whole address when that parameter is missing.
                        currentHyperlink.ScreenTip = GetScreenTipFromHyperlinkAddress(currentHyperlinkAddress);

                        if (null == hyperlinkStyle)
                        {
                            // The workbook's Hyperlink style is looked up once per sheet. If it is
                            // missing, it is created from the font settings applied to the used
                            // range.
                            hyperlinkStyle = ActiveWorkbook.GetStyle(@"Hyperlink");
                        }

                        if (null == hyperlinkStyle)
                        {
                            Log.Info(@"Hyperlink was not found in " + worksheet.Name);

                            CreateHyperlinkStyle(usedRange);
                            styles.Add(@"Hyperlink", usedRange);
                            hyperlinkStyle = styles[@"Hyperlink"];
                        }
                    }
                }

                Range unionedRange = unioner.GetUnionedResult();
                if (unionedRange != null && hyperlinkStyle != null)
                {
                    unionedRange.Style = hyperlinkStyle;
                }
            }
            catch (Exception ex)
            {
                Log.Warn(@"Failed to apply hyperlink style for worksheet " + worksheet.Name, ex);
            }
        }

        public static void CreateHyperlinkStyle(Range usedRange)
        {
            Microsoft.Office.Interop.Excel.Font font = usedRange.Font;
            font.Name = @"Arial";
            font.ColorIndex = 5; // 5 means blue
            font.Size = 10;
            font.FontStyle = @"Regular";
            font.Strikethrough = false;
            font.Superscript = false;
            font.Subscript = false;
            font.OutlineFont = false;
            font.Shadow = false;
            font.Underline = 2; // 2 means XlUnderlineStyle.xlUnderlineStyleSingle
        }

        public static string GetScreenTipFromHyperlinkAddress(string hyperlinkAddress)
        {
            if (hyperlinkAddress == string.Empty)
            {
                return string.Empty;
            }

            Match match = Regex.Match(hyperlinkAddress.ToLower(), @"display_string=([^&]*)");
            // Groups.Count is 2 even when there is no match, so a link without display_string
            // returns an empty string instead of the address.
            if (match.Groups.Count == 2)
            {
                return match.Groups[1].Value;
            }

            return hyperlinkAddress;
        }

        /// <summary>
        /// Replaces all =FDS code with their results.
        /// Typically called not as part of Sync but via a separate mechanism.
        /// </summary>
        public void ReplaceFDSFormulasWithValues()
        {
            var currentCalculation = Calculation;
            try
            {
                // Calculation stays manual while copying and pasting values, and the previous mode
                // is restored in the finally block.
                Calculation = XlCalculation.xlCalculationManual;

                if (_fdsRanges == null) return;

                foreach (var fdsRange in _fdsRanges)
                {
                    if (fdsRange == null) continue;
                    var worksheet = fdsRange.Worksheet;
                    if (worksheet == null || worksheet.ProtectContents) continue;
                    worksheet.Activate();

                    var rangeBeforeCopyPaste = SelectedRange;

                    foreach (Range fdsArea in fdsRange.Areas)
                    {
                        HandleDynamicArraysForPasteValuesAndComments(fdsArea);
                    }

                    // The selection is restored, since copy and paste changes it.
                    rangeBeforeCopyPaste.Select();
                }
            }
            finally
            {
                Calculation = currentCalculation;
            }
        }

        private void HandleDynamicArraysForPasteValuesAndComments(Range area)
        {
            // Spilled dynamic arrays are pasted per cell, using the whole spill of each cell where
            // there is one.
            if (IsDynamicArrayAware && GetRangeSpillType(area) != SpillType.Nonspilled)
            {
                foreach (Range cell in area)
                {
                    PasteValuesAndCommentsWithRetry(DynamicArray(cell) ?? cell);
                }
            }
            else
            {
                PasteValuesAndCommentsWithRetry(area);
            }
        }

        /// <summary>
        /// Pastes only the values and comments of a range (no defined names or data validation)
        /// </summary>
        /// <param name="range">range to paste on</param>
        private static void PasteValuesAndComments(Range range)
        {
            range.Copy();
            range.PasteSpecial(XlPasteType.xlPasteValues);
            range.PasteSpecial(XlPasteType.xlPasteComments);

            try
            {
                // Clearing the clipboard is best effort. A failure is only logged.
                Clipboard.Clear();
            }
            catch (Exception ex)
            {
                Log.Warn(P.Resources.ClipboardClearErrMsg, ex);
            }
        }

        private static void PasteValuesAndCommentsWithRetry(Range range)
        {
            try
            {
                PasteValuesAndComments(range);
            }
            catch
            {
                // retry once if the copy/paste failed
                PasteValuesAndComments(range);
            }
        }

        /// <summary>
        /// Save each FDSFormula dimension and value into its own validation
        /// </summary>
        public void SaveFDSFormulasToValidation()
        {
            StatusBar = P.Resources.DeactivateFDSStatusMsg;
            _activationChoice = Constants.ActivationOptions.None;
            FindFDSFormulas(WriteFDSFormulaToValidation, Constants.FindAllFds);
        }

        /// <summary>
        /// Writes a single FDSFormula to its validation
        /// </summary>
        /// <param name="range">Range to write FDS formula to</param>
        /// <returns>True if successful, false if not</returns>
        private bool WriteFDSFormulaToValidation(Range range)
        {
            try
            {
                if (range == null || range.Worksheet.ProtectContents) return false;

                // An InputTitle of "BelreVo Formula" marks a cell that already holds a stored
                // formula. Writing it again would replace the stored formula with the current
                // values.
                var activationTitle = range.GetFirstCell().Validation.InputTitle;
                if (activationTitle != null && activationTitle.Equals("BelreVo Formula"))
                {
                    return true; // skip this cell because it's already deactivated
                }

                OutputArrayType outputArrayType;
                Range formulaRange;
                if (GetRangeSpillType(range) == SpillType.Spilled)
                {
                    formulaRange = DynamicArray(range) ?? range;
                    outputArrayType = OutputArrayType.DynamicArray;
                }
                else
                {
                    formulaRange = range;
                    outputArrayType = range.SafeHasArray() ? OutputArrayType.CSEArray : OutputArrayType.SingleCell;
                }

                if (outputArrayType != OutputArrayType.SingleCell)
                {
                    int nRows = formulaRange.Rows.Count;
                    int nCols = formulaRange.Columns.Count;

                    for (int row = 1; row <= nRows; row++)
                    {
                        for (int col = 1; col <= nCols; col++)
                        {
                            var validationCell = formulaRange[row, col] as Range;
                            if (validationCell != null)
                            {
                                AddFDSValidation(validationCell);

                                if (row == 1 && col == 1)
                                {
                                    // Only the top-left cell carries the dimensions.
                                    // RestoreFDSFormula resizes from that cell, and the type
                                    // suffix must match the OutputArrayType names.
                                    validationCell.Validation.ErrorTitle = string.Format(CultureInfo.InvariantCulture, "{0}x{1}x{2}", nRows, nCols, outputArrayType.ToString());
                                }
                                // Value2 of an empty cell is null, so Equals here would throw. The
                                // catch below then removes the validation and warns the user.
                                if (!validationCell.Value2.Equals(string.Empty))
                                {
                                    validationCell.Validation.ErrorMessage = Convert.ToString(validationCell.Value2);
                                }

                                string formula = formulaRange.SafeGetFormulaArray();
                                if (null != formula)
                                {
                                    validationCell.Validation.InputMessage = formula;
                                }
                            }
                        }
                    }
                }
                else
                {
                    AddFDSValidation(formulaRange);
                    formulaRange.Validation.ErrorTitle = "1x1x" + OutputArrayType.SingleCell;
                    formulaRange.Validation.ErrorMessage = Convert.ToString(formulaRange.Value2);
                    string formula = formulaRange.SafeGetFormula();
                    if (null != formula)
                    {
                        range.Validation.InputMessage = formula;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                // Partial validation on a failed cell would make it look deactivated with
                // incomplete data, so it is removed.
                range.Validation.Delete();
                Log.Warn(@"Error writing FDS formula to validation: " + range.SafeGetAddress(true), ex);
                WarnUserWritingValidationFailed(range);
                return false;
            }
        }

        private void WarnUserWritingValidationFailed(Range range)
        {
            // skip if the user already chose to proceed for all cells
            if (_activationChoice == Constants.ActivationOptions.Keep)
            {
                return;
            }

            Worksheet worksheet = range.Worksheet;
            if (worksheet == null) return;

            // need to set a visible worksheet so that dialog boxes doesn't look strange
            ScreenUpdating = true;
            worksheet.Activate();
            range.Select();

            string[] buttonArray = { P.Resources.Proceed, P.Resources.Undo };
            var userChoice = CustomDialog.ShowDialogWithChkBox(@"BelreVo", P.Resources.DeactivationFailureWarning1 + range.SafeGetAddress(false) + P.Resources.Of + worksheet.Name + P.Resources.DeactivationFailureWarning2,
                buttonArray, IconType.Question, default(uint), 1, P.Resources.SameActionMsg);
            switch (userChoice.BtnClickResult)
            {
                case 0: // Proceed - with all other cells not having =FDS formulas
                    if (userChoice.IsCheckBoxChecked)
                    {
                        _activationChoice = Constants.ActivationOptions.Keep;
                    }
                    // turn off screen updating to prevent the worksheet from jumping around
                    ScreenUpdating = false;
                    break;
                // Undo puts back every formula deactivated so far, then cancels the rest of the
                // deactivation pass.
                case 1: // Undo
                    RestoreFDSFormulasFromValidation();
                    CancelRequested = true;
                    break;
            }
        }

        /// <summary>
        /// Adds FDS formula validation to the range
        /// </summary>
        /// <param name="rng">The range where =FDS formula was stored</param>
        private void AddFDSValidation(Range rng)
        {
            rng.Validation.Delete();
            rng.Validation.Add(XlDVType.xlValidateInputOnly, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
            rng.Validation.InputTitle = "BelreVo Formula";
            rng.Validation.ShowError = false;
            rng.Validation.ShowInput = AddDeactivationToolTips;
        }

        /// <summary>
        /// Restores all =FDS formulas using there written validations
        /// </summary>
        public void RestoreFDSFormulasFromValidation()
        {
            StatusBar = P.Resources.ReactivateFDSStatusMsg;
            _activationChoice = Constants.ActivationOptions.None;

            foreach (Range validationCells in GetNonCacheWorksheets(SheetsInActiveWorkbook).Where(ws => !ws.ProtectContents).
                Select(ws => ws.UsedRange.GetSpecialCells(XlCellType.xlCellTypeAllValidation)).
                Where(validationCells => validationCells != null))
            {
                for (var area = 1; area <= validationCells.Areas.Count; area++)
                {
                    var a = validationCells.Areas.Item(area);
                    for (var r = 1; r <= a.Rows.Count; r++)
                    {
                        for (var c = 1; c <= a.Columns.Count; c++)
                        {
                            if (CancelRequested) return;

                            RestoreFDSFormula(a.Cells[r, c] as Range);
                        }
                    }
                }
            }

            if (null != ActiveWorksheet)
            {
                ActiveWorksheet.Range[@"A1"].Select();
            }
        }

        /// <summary>
        /// Restores a single =FDS formula in the range
        /// </summary>
        /// <param name="range">The range to restore the =FDS formula too</param>
        private void RestoreFDSFormula(Range range)
        {
            try
            {
                if (range == null) return;
                var activationTitle = range.Validation.InputTitle;
                if (activationTitle == null || !activationTitle.Equals("BelreVo Formula")) return;

                bool safeToDeactivateAll = true;

                if (range.Validation.ErrorTitle == null) return;
                // ErrorTitle holds "rows x cols x type" as written by WriteFDSFormulaToValidation,
                // for example "3x2xCSEArray". The legacy two-part form "3x2" has no type and falls
                // back through DetermineOutputArrayType.
                var dimensionString = range.Validation.ErrorTitle.Split('x');
                int rows = int.Parse(dimensionString[0], CultureInfo.InvariantCulture);
                int cols = int.Parse(dimensionString[1], CultureInfo.InvariantCulture);
                OutputArrayType originalOutputArrayType = DetermineOutputArrayType(rows, cols, (dimensionString.Length == 3 ? dimensionString[2] : String.Empty));
                bool wasDynamicArray = originalOutputArrayType == OutputArrayType.DynamicArray;

                string formula = range.Validation.InputMessage;
                if (formula == null) return;

                // if dimensions are > 1x1, verify cell placement and value changes before insertion
                for (var r = 1; r <= rows; r++)
                {
                    for (var c = 1; c <= cols; c++)
                    {
                        // The loop stops checking once the user has chosen Restore for all cells,
                        // or once this block is already known to keep its edited values.
                        if (_activationChoice == Constants.ActivationOptions.Restore || !safeToDeactivateAll) break; // skip this cell because user already told us to handle everything

                        var cell = range[r, c] as Range;
                        if (cell == null) continue;
                        var expectedValue = string.Empty;
                        activationTitle = cell.Validation.InputTitle;
                        if (activationTitle != null && activationTitle.Equals("BelreVo Formula"))
                        {
                            expectedValue = cell.Validation.ErrorMessage ?? string.Empty; // stored value
                        }
                        var actualValue = string.Empty;
                        if (cell.Value2 != null && !cell.Value2.Equals(string.Empty))
                        {
                            actualValue = Convert.ToString(cell.Value2); // actual value read from excel
                        }

                        // check if the value was changed
                        if (!actualValue.Equals(expectedValue))
                        {
                            if (_activationChoice == Constants.ActivationOptions.Keep)
                            {
                                // honor user choice to keep the changed values
                                safeToDeactivateAll = false;
                                break;
                            }

                            Worksheet worksheet = cell.Worksheet;
                            if (worksheet != null)
                            {
                                // need to set a visible worksheet so that dialog boxes doesn't look strange
                                worksheet.Activate();
                                cell.Select();

                                string[] buttonArray = { P.Resources.KeepMsg, P.Resources.RestoreMsg, P.Resources.Abort };
                                var userChoice = CustomDialog.ShowDialogWithChkBox(@"BelreVo", P.Resources.ReactivationConflictWarning1 + cell.SafeGetAddress(false) + P.Resources.Of + worksheet.Name + P.Resources.ReactivationConflictWarning2,
                                    buttonArray, IconType.Question, default(uint), 2, P.Resources.SameActionMsg);
                                switch (userChoice.BtnClickResult)
                                {
                                    case 0: // Keep - with all other cells having =FDS formulas
                                        if (userChoice.IsCheckBoxChecked)
                                        {
                                            _activationChoice = Constants.ActivationOptions.Keep; // turn off subsequent queries
                                        }
                                        safeToDeactivateAll = false;
                                        break;
                                    case 1: // Restore
                                        if (userChoice.IsCheckBoxChecked)
                                        {
                                            _activationChoice = Constants.ActivationOptions.Restore;
                                        }
                                        break;
                                    case 2: // Abort
                                        CancelRequested = true;
                                        return;
                                }
                            }
                        }
                    }
                }

                // A dynamic array formula is written to its single anchor cell and left to spill.
                // A CSE or legacy formula is written over the whole stored rows by cols block.
                var rowColRange = wasDynamicArray ? range : range.Resize[rows, cols];
                string format = rowColRange.NumberFormat as string ?? String.Empty;

                if (safeToDeactivateAll)
                {
                    // A text ("@") number format would make the formula be stored as text, so it
                    // is cleared to General around the write and then put back.
                    if (format.Equals("@"))
                    {
                        rowColRange.NumberFormat = "General"; // blank out to avoid Excel error on CSE array formulas
                    }
                    if (originalOutputArrayType == OutputArrayType.CSEArray)
                        rowColRange.FormulaArray = formula;
                    else
                    {
                        rowColRange.AssignRangeFormula(new RangeFormula(formula, IsDynamicArrayAware ? FormulaProperty.Formula2 : FormulaProperty.Formula));
                        // A dynamic array's rowColRange is only the anchor cell, so the full
                        // stored size is resized again here to reach the cells the spill will
                        // cover.
                        if (wasDynamicArray && (rows > 1 || cols > 1)) // clears legacy after first since first is assigned with double dimension resize (typical case)
                            ClearSpillChildrenValuesAndValidations(rowColRange.Resize[rows, cols]);
                    }

                    if (format.Equals("@"))
                        rowColRange.NumberFormat = "@"; // restore from earlier blank out
                }

                // Validation is removed even when the values were kept. The cells are then no
                // longer treated as deactivated formulas.
                rowColRange.Validation.Delete();
            }
            catch (Exception ex)
            {
                Log.Warn(@"Error restoring FDS formula from validation: " + range.SafeGetAddress(true), ex);
            }

        }

        internal OutputArrayType DetermineOutputArrayType(int row, int col, string originalArrayTypeWhenDeactivated)
        {
            if (row == 1 && col == 1)
                return OutputArrayType.SingleCell;

            // A stored DynamicArray type only restores as a dynamic array when this Excel supports
            // them; otherwise a multi-cell block falls back to a CSE array.
            return IsDynamicArrayAware && originalArrayTypeWhenDeactivated == OutputArrayType.DynamicArray.ToString() 
                ? OutputArrayType.DynamicArray
                : OutputArrayType.CSEArray;
        }

        private void ClearSpillChildrenValuesAndValidations(Range range)
        {
            if (null == range)
            {
                Log.Error("Unable to clear spill children values and validations on null range.");
                return;
            }

            // Index 1 is the anchor cell that holds the restored dynamic formula. Only the
            // following cells, which the spill fills, are cleared so they do not block it.
            for (var i = 2; i <= range.Count; i++)
            {
                try
                {
                    var childRange = range.Cells[i, Type.Missing];
                    childRange.Value2 = string.Empty;
                    childRange.Validation.Delete();
                }
                catch (Exception ex)
                {
                    Log.Error("Unable to clear the values and validation of spill child", ex);
                }
            }
        }

        /// <summary>
        /// Gets the =FDS formula data from a range if it has it
        /// </summary>
        /// <param name="range">Range possibly containing activation data</param>
        /// <returns>Null if not FDS activated or data if activated</returns>
        public static DeactivationData GetDeactivationData(Range range)
        {
            if (range == null)
            {
                return null;
            }

            string activationTitle = range.Validation.InputTitle;
            if (activationTitle == null || !activationTitle.Equals("BelreVo Formula"))
            {
                return null;
            }

            return new DeactivationData() {Formula = range.Validation.InputMessage, Dimensions = range.Validation.ErrorTitle, OriginalValue = range.Validation.ErrorMessage};
        }

        /// <summary>
        /// Shows the save copy as dialog box for the active workbook and creates the file
        /// </summary>
        /// <param name="dialogBoxTitle">Title for the save dialog box</param>
        /// <returns>The name of the output file. null if the user cancels the dialog box.</returns>
        public string SaveActiveWorkbookCopy(string dialogBoxTitle)
        {
            var activeWorkbook = ActiveWorkbook;
            string fileSaveFilter = GetSaveCopyAsFileFilter(activeWorkbook);

            // GetSaveAsFilename returns the boolean false when the user cancels, so its text
            // "False" signals a cancel.
            dynamic fullPath = ExcelApp.GetSaveAsFilename(@"V_" + activeWorkbook.Name, fileSaveFilter, Type.Missing, dialogBoxTitle, Type.Missing).ToString();

            if (fullPath == false.ToString())
            {
                return null;
            }

            // A workbook already open at the target path is closed without saving, so that the
            // copy can overwrite it.
            CloseWorkbook(fullPath, false);
            activeWorkbook.SaveCopyAs(fullPath);
            return fullPath;
        }

        /// <summary>
        /// Gets the file format string for the save (workbook.SaveCopyAs) dialog box filter
        /// </summary>
        /// <param name="wb">The workbook that SaveCopyAs will be used on</param>
        /// <returns>the file format string for the save (workbook.SaveCopyAs) dialog box filter</returns>
        private string GetSaveCopyAsFileFilter(Workbook wb)
        {
            string ext;
            switch (wb.FileFormat)
            {
                case XlFileFormat.xlExcel8:
                    ext = @".xls";
                    break;
                case XlFileFormat.xlExcel12:
                    ext = @".xlsb";
                    break;
                case XlFileFormat.xlOpenXMLWorkbook:
                    ext = @".xlsx";
                    break;
                case XlFileFormat.xlOpenXMLWorkbookMacroEnabled:
                    ext = @".xlsm";
                    break;
                default:
                    string wbName = wb.Name;
                    if (wbName.Contains(@"."))
                    {
                        ext = Path.GetExtension(wbName);
                    }
                    else
                    {
                        ext = @".xls"; // default if the name has no extension
                    }
                    break;
            }

            // The result has the form "description,*.ext". The description is null when no save
            // filter matches.
            return GetFileFormatDescription(ext) + @",*" + ext;
        }

        /// <summary>
        /// Retrieve the file format description from the Excel Filter FileDialogFilters for the SaveAs dialog
        /// </summary>
        /// <param name="extArg">The file extension to look for</param>
        /// <returns>The file format description that matches the extension</returns>
        private string GetFileFormatDescription(string extArg)
        {
            foreach (dynamic filter in ExcelApp.FileDialog[MsoFileDialogType.msoFileDialogSaveAs].Filters)
            {
                string filterArg = filter.Extensions;
                // The text after the first "*" is compared to the extension, for example "*.xlsx"
                // gives ".xlsx".
                string ext = filterArg.Substring(filterArg.IndexOf(@"*") + 1);
                if (ext.Length == extArg.Length && ext.Equals(extArg))
                {
                    return filter.Description;
                }
            }

            // couldn't find the save filter description? something is wrong with the file
            // extension; this shouldn't happen because we set the filter based on the file ext
            return null;
        }

        /// <summary>
        /// Whether Name String contains Check String
        /// </summary>
        /// <param name="nameStr">Name string</param>
        /// <param name="checkStr">Check string</param>
        /// <returns>True if Name String contains Check String, false if not</returns>
        public bool CheckContains(string nameStr, string checkStr)
        {
            return nameStr.Contains(checkStr);
        }

        /// <summary>
        /// Removes LEGACY audit and validations; for GetWorkbook migration purposes
        /// </summary>
        public bool RemoveLegacyAuditing(ref int validationCleanupCnt)
        {
            try
            {
                StatusBar = P.Resources.WorkbookCleanupStatusMsg;

                validationCleanupCnt = ClearValidation(GetNonCacheWorksheets(SheetsInActiveWorkbook), @"DontRemoveTheErrorMessage");
            }
            catch (Exception ex)
            {
                Log.Error(@"Unable to clean up audit info", ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Checks a given string for any defined name conflicts with ==FDS
        /// </summary>
        /// <param name="nameStr">string that defines a defined name in Excel</param>
        /// <param name="formulaStr">==FDS or =FDS string to check against</param>
        /// <returns>If nameStr string conflicts with ==FDS or =FDS, then returns true. Otherwise, returns false.</returns>
        public bool CheckForNameConflictingWithFormula(string nameStr, string formulaStr)
        {
            return nameStr.Equals(formulaStr, StringComparison.OrdinalIgnoreCase) ||
                (nameStr.EndsWith(@"!" + formulaStr, StringComparison.OrdinalIgnoreCase) &&
                    GetNonCacheWorksheets(SheetsInActiveWorkbook).Any(nonCacheWorksheet => nameStr.Equals(nonCacheWorksheet.Name + @"!" + formulaStr, StringComparison.OrdinalIgnoreCase) ||   // checking w/ no quotes
                                                                                            nameStr.Equals(@"'" + nonCacheWorksheet.Name + @"'!" + formulaStr, StringComparison.OrdinalIgnoreCase)));  // checking with quotes
        }

        /// <summary>
        /// Attempts to replace any =FDS or ==FDS formula that return #REF!
        /// Usually happens on Excel cut paste operations
        /// </summary>
        public bool ResolveRefErrors()
        {
            var protectWarningNeeded = false;
            try
            {
                StatusBar = P.Resources.RepairFdsFormulasStatusMsg;    
                foreach (_Worksheet worksheet in GetNonCacheWorksheets(SheetsInActiveWorkbook))
                {
                    if (worksheet.ProtectContents)
                    {
                        protectWarningNeeded = true;
                        continue;
                    }

                    dynamic usedRange = worksheet.UsedRange;
                    if (null != usedRange)
                    {
                        dynamic errorCells = null;
                        try
                        {
                            // SpecialCells throws when there are no error cells, so the catch
                            // moves on to the next sheet.
                            errorCells = usedRange.SpecialCells(XlCellType.xlCellTypeFormulas, XlSpecialCellsValue.xlErrors);
                        }
                        catch
                        {
                            // do nothing because the exception occurs when there're no error cells
                            continue;
                        }

                        if (null != errorCells)
                        {
                            foreach (Range range in errorCells)
                            {
                                try
                                {
                                    if (IsDynamicArrayAware)
                                    {
                                        dynamic cell = range;
                                        // The formula is assigned back to itself so Excel parses
                                        // it again. This can clear #REF errors that come from cut
                                        // and paste.
                                        cell.Formula2 = cell.Formula2 as string; // sets native Formula/Formula2 (e.g. SEQUENCE)
                                    }
                                    else
                                    {
                                        range.Formula = range.Formula as string; // sets native CSE formula
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Log.Warn(@"Unable to fix possible cell #REF error for cell: " + range.SafeGetAddress(), ex);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Warn(@"Unable to resolve all #REF errors", ex);
                return false;
            }
            finally
            {
                StatusBar = false;
            }

            if (protectWarningNeeded)
            {
                // no automatic fix available if the sheet is protected, just warn the user
                CustomDialog.ShowMessage(P.Resources.ResolveRefErrsProtectedWarning);
            }

            return true;
        }

        /// <summary>
        /// The Save interceptor that prompts Save As for unsaved workbooks
        /// </summary>
        /// <param name="autoSave">Whether it is an auto save action, true for auto save, false for manual save</param>
        /// <returns>Whether call succeed or not</returns>
        public bool SyncSave(bool autoSave)
        {
            try
            {
                CheckContext();
                Workbook wb = ActiveWorkbook;

                if (null == wb || wb.ReadOnly)
                {
                    return false;
                }

                bool isNewWorkbook = IsNewWorkbook();
                // attempt to save if unsaved
                if (isNewWorkbook || !wb.Saved)
                {
                    // A manual save, or any save of a new workbook, asks for the path. An autosave
                    // of a workbook already on disk saves in place.
                    if (!autoSave || isNewWorkbook) // we need confirmation of file path
                    {
                        string newFileFullName = ShowSaveAsDialog();
                        if (String.IsNullOrEmpty(newFileFullName))
                        {
                            // user canceled the Save dialog
                            return false;
                        }
                        SaveAsWorkbook(newFileFullName);
                    }
                    else
                    {
                        wb.Save();
                    }
                }
            }
            catch (Exception ex)
            {
                HandleError(ex, "Save() failed");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Check if the workbook is a new workbook
        /// </summary>
        /// <returns>true if the workbook is new otherwise false</returns>
        public bool IsNewWorkbook()
        {
            try
            {
                // A workbook that has never been saved has an empty Path.
                return ActiveWorkbook.Path == string.Empty;
            }
            catch (Exception ex)
            {
                Log.Warn("IsNewWorkbook failed", ex);
                return false;
            }
        }

        /// <summary>
        /// Sets the range to an identifier string at very low weight
        /// </summary>
        /// <param name="range">The range to set.</param>
        /// <param name="formatAsIdentifiers">True to format as identifiers; false to clear format string.</param>
        public void ApplyDataFormat(Range range, bool formatAsIdentifiers)
        {
            if (range == null)
            {
                return;
            }

            foreach (Range rangeCell in range.Cells)
            {
                string originalValueStr = rangeCell.GetContentAsString();
                if (string.IsNullOrEmpty(originalValueStr)) continue;
                string currentFormatStr = Convert.ToString(rangeCell.NumberFormat);

                if (formatAsIdentifiers)
                {
                    // Keywords, values containing "^" and values longer than 10 characters are
                    // left as they are, and only a scientific format is removed. Other values get
                    // a leading quote so Excel keeps them as text.
                    if (Constants.BelreVoKeywords.Contains(originalValueStr, StringComparer.OrdinalIgnoreCase) ||
                        originalValueStr.Contains(@"^") || originalValueStr.Length > 10)
                    {
                        if (currentFormatStr.Equals(@"0.00E+00"))
                        {
                            rangeCell.NumberFormat = @"";
                        }
                    }
                    else
                    {
                        rangeCell.Value = @"'" + originalValueStr;
                        rangeCell.NumberFormat = @"0.00E+00";
                    }
                }
                else
                {
                    // Only cells carrying this marker format are reverted.
                    if (currentFormatStr.Equals(@"0.00E+00"))
                    {
                        rangeCell.Value = originalValueStr;
                        rangeCell.NumberFormat = @"";
                    }
                }
            }
        }

        static LeoExcelApp()
        {
            VolatileCodes = new Dictionary<string, string>
            {
                { P.Resources.Today + "()", "FDS(\"\",\"PDJ(NOW)\")" },
                { P.Resources.Now + "()", "FDS(\"\",\"PDJ(NOW)\")" }
            };
            _shouldUseDirtyRangeCalculate = RegistryHelper.GetRegistryBoolSetting(@"Excel Link", @"UseDirtyRangeCalculate", true);
            IsXmlCacheEnabled = AtlasProductValidity.IsAtlasFeatureActive(@"EqualsFdsEnableXmlCache");
            IsXmlCacheDiagnosticEnabled = RegistryHelper.GetRegistryBoolSetting(@"Excel Link", @"EnableXmlCacheDiagnosticLogging", false);
        }

        internal enum OutputArrayType
        {
            SingleCell,
            CSEArray,
            DynamicArray
        }

        [JsonObject]
        private partial struct CacheMetrics
        {
            public CacheMetrics(long timeInMs, int size, string error = null)
            {
                TimeInMs = timeInMs;
                Size = size;
                Error = error;
            }
        }

        internal static partial class ErrorConverter
        {
            public static string WrapperToString(System.Runtime.InteropServices.ErrorWrapper comErrWrapper)
            {
                // The indexer throws for an ErrorWrapper that is not in the map, which would fail
                // serialization.
                return ErrStrings[comErrWrapper];
            }

            public static System.Runtime.InteropServices.ErrorWrapper StringToWrapper(string errText)
            {
                System.Runtime.InteropServices.ErrorWrapper errorWrapper;
                if (!ErrWrappers.TryGetValue(errText, out errorWrapper))
                {
                    return null;
                }
                return errorWrapper;
            }

            static ErrorConverter()
            {
                ErrStrings = new Dictionary<System.Runtime.InteropServices.ErrorWrapper, string>
                {
                    { Constants.ErrCalc, "#Calc" },
                    { Constants.ErrValue, "#Value" },
                    { Constants.ErrNum, "#NUM" }
                };
                ErrWrappers = new Dictionary<string, System.Runtime.InteropServices.ErrorWrapper>
                {
                    { "#Calc", Constants.ErrCalc },
                    { "#Value", Constants.ErrValue },
                    { "#NUM", Constants.ErrNum }
                };
            }
        }

        private class FormulaCacheDeserializer : JsonConverter
        {
            public override bool CanConvert(System.Type objectType)
            {
                // Applies to values of type object only, so every dictionary value is read through
                // this converter.
                return objectType == typeof(object);
            }

            public override bool CanWrite
            {
                get
                {
                    return false;
                }
            }

            public override object ReadJson(JsonReader reader, System.Type objectType, object existingValue, JsonSerializer serializer)
            {
                switch (reader.TokenType)
                {
                    case JsonToken.StartArray:
                        var json = Newtonsoft.Json.Linq.JToken.Load(reader);
                        Newtonsoft.Json.Linq.JTokenType type;
                        if (json.Type == Newtonsoft.Json.Linq.JTokenType.Array)
                        {
                            type = Newtonsoft.Json.Linq.JTokenType.Array;
                            var child = json.First;
                            // An array whose first element is itself an array is read as a 2-D
                            // array, and rows of different lengths are made square.
                            if ((child != null) && (child.Type == type))
                            {
                                // These are 2-d arrays
                                object[][] array = json.ToObject<object[][]>(serializer);
                                // Need to fix these arrays since they may have been serialized from C# System.Array
                                return ArrayResizing.MakeSquareObject(array);
                            }
                            return json.ToObject<object[]>(serializer);
                        }
                        else
                        {
                            Log.Warn("StartArray token was not array type");
                        }
                        break;
                    case JsonToken.Integer:
                        return reader.Value;
                    case JsonToken.String:
                        // Strings that match a known error text are turned back into COM error
                        // values, and other strings stay as text.
                        System.Runtime.InteropServices.ErrorWrapper errWrapper = ErrorConverter.StringToWrapper((string)reader.Value);
                        if (errWrapper != null)
                        {
                            return errWrapper;
                        }
                        break;
                }

                return serializer.Deserialize(reader);
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                throw new NotSupportedException();
            }
        }

        private class ErrorWrapperToStringConverter : JsonConverter
        {
            public override bool CanConvert(System.Type objectType)
            {
                return objectType == typeof(System.Runtime.InteropServices.ErrorWrapper);
            }

            public override object ReadJson(JsonReader reader, System.Type objectType, object existingValue, JsonSerializer serializer)
            {
                throw new NotSupportedException();
            }

            public override bool CanRead
            {
                get
                {
                    return false;
                }
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                writer.WriteValue(ErrorConverter.WrapperToString((System.Runtime.InteropServices.ErrorWrapper)value));
            }
        }
    }

    internal partial class LeoExcelApp
    {
        /// <summary>
        /// UnsafeExcel temporarily allows HandleError to rethrow errors from the base class
        /// and restores the previous setting when disposed
        /// </summary>
        public partial class UnsafeExcel : IDisposable
        {
            public UnsafeExcel()
            {
                // The previous value is kept so that nested scopes restore correctly.
                _previousState = _baseClassCanThrow;
                _baseClassCanThrow = true;
            }

            public void Dispose()
            {
                _baseClassCanThrow = _previousState;
            }
        }
    }
}
