/*
 * Temporarily clears Excel autofilters from a workbook and later puts them back, so work done in
 * between sees every row. The constructor does the clearing and RestoreFilters undoes it, so one
 * instance serves one save followed by one restore. If any chosen worksheet holds a table, each
 * active filter's column, operator and criteria are recorded and reapplied one by one. Otherwise a
 * named custom view captures the filter state, and on restore it is shown again and then deleted.
 * Worksheets whose filters could not be saved or cleared are collected by name, and Create returns
 * a do-nothing saver when the feature is off.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using CustomView = Microsoft.Office.Interop.Excel.CustomView;
using Range = Microsoft.Office.Interop.Excel.Range;

namespace BelreVo.LEO.CoiHook
{
    // Used for logging purposes
    internal class FilterMetric
    {
        /// <summary>
        /// Durations that the save and restore timers hand to their callbacks, carried here
        /// unchanged.
        /// </summary>
        public readonly double SaveTime;
        public readonly double RestoreTime;
        /// <summary>
        /// For FilterSaver this is _filterCount: active filters in table mode, but filtered
        /// worksheets in custom-view mode.
        /// </summary>
        public readonly int FiltersSaved;

        public FilterMetric(double saveTime, double restoreTime, int filtersSaved)
        {
            SaveTime = saveTime;
            RestoreTime = restoreTime;
            FiltersSaved = filtersSaved;
        }
    }
    
    /// <summary>
    /// Used when filter saving is off: it reports no errors, restores nothing and gives all-zero
    /// metrics. Its error set is null rather than empty, so callers should check HasFilterErrors
    /// before reading it.
    /// </summary>
    internal class NullFilterSaver : IFilterSaver
    {
        public bool HasFilterErrors => false;

        public HashSet<string> WorksheetNamesWithFilterErrors => null;
        
        public void RestoreFilters(bool canSetCalcToManual) {} // No filters to restore

        public FilterMetric GetFilterMetrics()
        {
            return new FilterMetric(0, 0, 0);
        }
    }
    
    internal partial class FilterSaver : IFilterSaver
    {
            private readonly ExcelApplication _excel;
            /// <summary>
            /// Compared with the restore count in RestoreFilters. It counts active filters in table
            /// mode or filtered worksheets in view mode. Zero makes RestoreFilters do nothing.
            /// </summary>
            private int _filterCount;
            /// <summary>
            /// Set only in view mode when the view is created; null tells
            /// RestoreAutoFiltersUsingCustomView that there is nothing to show.
            /// </summary>
            private CustomView _view;
            /// <summary>
            /// Name of the temporary custom view, which RestoreAutoFiltersUsingCustomView deletes
            /// right after showing it.
            /// </summary>
            private const string ViewName = "__FDSREFRESHVIEW__";

            /// <summary>
            /// Filled only in table mode, with one entry per recorded filter, and emptied by
            /// RestoreAutoFilters.
            /// </summary>
            private readonly List<FilterProperties> _savedFilters;
            public HashSet<string> WorksheetNamesWithFilterErrors { get; }
            /// <summary>
            /// Chosen once in the constructor and read again in RestoreFilters, so saving and
            /// restoring use the same mode.
            /// </summary>
            private readonly bool _workbookHasTables;
            private double _filtersSaveTime;
            private double _filtersRestoreTime;

            /// <summary>
            /// Never null in this class, because the set is created in the constructor before
            /// anything that can throw.
            /// </summary>
            public bool HasFilterErrors => WorksheetNamesWithFilterErrors.Count > 0;

            /// <summary>
            /// Holds what is needed to call Range.AutoFilter again for one column: sheet name, A1
            /// address of the filter range, 1-based column within that range, operator and
            /// criteria. An array first criterion is moved to FirstCriteriaArray only when an
            /// operator is set.
            /// </summary>
            private class FilterProperties
            {
                public readonly string WorksheetName;
                public readonly string RangeAddress;
                public readonly int Offset;
                public readonly XlAutoFilterOperator FilterOperator;
                public readonly object FirstCriteria;
                public readonly Array FirstCriteriaArray;
                public readonly object SecondCriteria;

                public FilterProperties(string wsName, string address, int offset, XlAutoFilterOperator filterOperator, object criteria1, Array criteria1Array, object criteria2)
                {
                    WorksheetName = wsName;
                    RangeAddress = address;
                    Offset = offset;
                    FilterOperator = filterOperator;
                    FirstCriteria = criteria1; // If this is arrayed, then it will be null
                    FirstCriteriaArray = criteria1Array; // This will be null if criteria 1 is not an array
                    SecondCriteria = criteria2; // This will be null if there are no second criteria
                }
            }

            /// <summary>
            /// Saving happens during construction. Exceptions raised while saving are logged, not
            /// thrown; if one occurs before counting finishes, _filterCount stays 0 and
            /// RestoreFilters later does nothing.
            /// </summary>
            public FilterSaver(ExcelApplication excel, bool canSetCalcToManual, List<Worksheet> worksheets = null)
            {
                _savedFilters = new List<FilterProperties>();
                WorksheetNamesWithFilterErrors = new HashSet<string>();
                
                _excel = excel;

                try
                {
                    // The timer's callback stores the elapsed time in _filtersSaveTime for
                    // GetFilterMetrics. A null or empty worksheets list means every worksheet in
                    // the active workbook except those named in Constants.BelrevoSheetNames. A
                    // single table in any chosen sheet switches the whole run to per-filter
                    // saving.
                    using (new LoggingTimerWithAction("Unfilter workbook", timing => { _filtersSaveTime = timing; }))
                    {
                        // If the user has passed in a list of worksheets, use that. If not, unfilter the whole workbook
                        var worksheetList = worksheets?.Count > 0 ? worksheets
                            : excel.ActiveWorkbook.Worksheets
                                .Cast<Worksheet>()
                                .Where(ws => !IsBelreVoSheetName(ws.Name)).ToList();

                        // Determine if we are going to unfilter using tables or using CustomViews. If there is at least one table in the workbook, use tables.
                        _workbookHasTables = worksheetList.Any(ws => ws.ListObjects.Count != 0);

                        // Find all filters in the worksheet
                        _filterCount = _workbookHasTables ? FindAutoFiltersInWorksheetList(worksheetList, canSetCalcToManual)
                            : FindAutoFiltersInWorksheetListUsingCustomView(worksheetList);
                    }

                    if (_filterCount > 0)
                        Log.Info($"Temporarily removed {_filterCount} autofilter(s) from the workbook by {(_workbookHasTables ? "unfiltering tables" : "creating CustomView")}");
                }
                catch (Exception ex)
                {
                    Log.Error("An exception was thrown when saving the workbook's filters", ex);
                }
            }

            /// <summary>
            /// When shouldUseFilterSaver is false, this returns NullFilterSaver and Excel is not
            /// touched at all.
            /// </summary>
            public static IFilterSaver Create(bool shouldUseFilterSaver, ExcelApplication excel, bool canSetCalcToManual, List<Worksheet> worksheetsToFilter = null)
            {
                return shouldUseFilterSaver ? new FilterSaver(excel, canSetCalcToManual, worksheetsToFilter) : (IFilterSaver)new NullFilterSaver();
            }

            /// <summary>
            /// Counts worksheets, not individual filters. The custom view is created only if at
            /// least one sheet is in filter mode, and it captures the filter state of all sheets in
            /// one step before any ShowAllData call runs.
            /// </summary>
            private int FindAutoFiltersInWorksheetListUsingCustomView(List<Worksheet> wsList)
            {
                // This is a lazy query, so WorksheetHasFilters is evaluated again by Count() and
                // again by the loop. The Count() check keeps a view from being created when
                // nothing is filtered.
                IEnumerable<Worksheet> worksheets = wsList.Where(ws => WorksheetHasFilters(ws));
                if (worksheets.Count() == 0)
                    return 0;

                try
                {
                    // The false and true arguments leave out print settings but keep row and
                    // column settings, which hold the hidden-row and filter state. On failure the
                    // method returns 0 and _view stays null, so restore has nothing to show.
                    _view = _excel.ActiveWorkbook.CustomViews.Add(ViewName, false, true);
                }
                catch (Exception ex)
                {
                    Log.Error($"Unable to create a custom view", ex);
                    return 0;
                }

                var count = 0;
                foreach (var worksheet in worksheets)
                {
                    // The sheet is counted before ShowAllData is called, so a sheet that fails to
                    // clear still counts toward the total that restore expects; its name also goes
                    // into the error set.
                    count++;
                    try
                    {
                        worksheet.AutoFilter.ShowAllData();
                    }
                    catch (Exception ex)
                    {
                        WorksheetNamesWithFilterErrors.Add(worksheet.Name);
                        Log.Error($"Unable to unapply filters in worksheet {worksheet.Name}", ex);
                        continue;
                    }
                }
                return count;
            }

            /// <summary>
            /// Processes each sheet in turn; a sheet that fails is recorded in the error set and
            /// the loop moves on. When allowed, calculation is set to manual first so Excel does
            /// not recalculate automatically while rows reappear.
            /// </summary>
            private int FindAutoFiltersInWorksheetList(List<Worksheet> wsList, bool canSetCalcToManual)
            {
                var count = 0;
                try
                {
                    if (canSetCalcToManual)
                        _excel.Calculation = XlCalculation.xlCalculationManual;
                    
                    using (new ExcelDisableScreenUpdate(_excel))
                    {
                        foreach (Worksheet worksheet in wsList)
                        {
                            try
                            {
                                count += FindAutoFiltersInWorksheet(worksheet);
                            }
                            catch (Exception ex)
                            {
                                WorksheetNamesWithFilterErrors.Add(worksheet.Name);
                                Log.Error($"Unable to unapply filters in worksheet {worksheet.Name}", ex);
                                continue;
                            }
                        }
                    }
                }
                catch (Exception ex)
                    {
                        Log.Error("An exception was thrown when finding filters in the worksheet list", ex);
                    }

                return count;
            }

            /// <summary>
            /// Returns the number of active filters found in the sheet's own filter range and in
            /// each table's range. It activates the sheet and reads worksheet.AutoFilter after each
            /// activation, then reactivates the cell the user started on. Exceptions propagate to
            /// FindAutoFiltersInWorksheetList, which marks the sheet as failed.
            /// </summary>
            private int FindAutoFiltersInWorksheet(Worksheet worksheet)
            {
                // Get the current cell address to set it back later
                worksheet.Activate();
                var activeAddress = _excel.ActiveCellAddress;
                var count = 0;

                // If the user's active cell is in a list object (a table), only search the rows/columns not on a table
                if (_excel.ActiveCell.ListObject != null)
                {
                    // Find the first qualifying row (exclude rows with tables in them)
                    var firstRangeNoTable = worksheet.UsedRange.Cast<Range>().FirstOrDefault(r => r.ListObject == null);

                    // UsedRange is walked cell by cell. A null result means every used cell lies
                    // inside a table, so only the tables below are processed.
                    if (firstRangeNoTable != null)
                    {
                        // If there is some form of outside range that isn't a table
                        firstRangeNoTable.Activate();
                        count += SaveAndShowFiltersInActivatedRange(worksheet);
                    }
                }
                else
                {
                    count += SaveAndShowFiltersInActivatedRange(worksheet);
                }

                // Loop through all list objects in the worksheet. ListObjects don't cover
                // any part of the sheet unless activated.
                foreach (ListObject listObject in worksheet.ListObjects)
                {
                    // Activate the range of this list object
                    listObject.Range.Activate();
                    count += SaveAndShowFiltersInActivatedRange(worksheet);
                }

                // Return to the cell address the user was at
                worksheet.Range[activeAddress].Activate();
                return count;
            }

            /// <summary>
            /// Records every active filter of worksheet.AutoFilter, then clears them all with
            /// ShowAllData. The returned count includes filters that failed to record, so a failed
            /// save later shows up as a mismatch at restore.
            /// </summary>
            private int SaveAndShowFiltersInActivatedRange(Worksheet worksheet)
            {
                if (!WorksheetHasFilters(worksheet))
                    return 0;
                int count = worksheet.AutoFilter.Filters.Cast<Filter>().Where(f => f.On).Count();
                string rangeAddress = worksheet.AutoFilter.Range.Address[Type.Missing, Type.Missing, XlReferenceStyle.xlA1, Type.Missing, Type.Missing];
                // 1-based column position within the filter range. It is incremented before the On
                // check, so inactive columns still advance it: with three columns and only the
                // third one on, Offset is 3.
                int columnNumber = 0;
                foreach (Filter filter in worksheet.AutoFilter.Filters)
                {
                    try
                    {
                        columnNumber++;
                        if (!filter.On)
                            continue;

                        object criteria1 = filter.Criteria1;
                        Array criteria1Array = null;
                        string criteria2 = null;
                        XlAutoFilterOperator operatorEnum = 0;

                        // With no operator, only Criteria1 is kept. With an operator, an array
                        // Criteria1 moves to the array field and Criteria2 is not read; otherwise
                        // Criteria2 is read as a string.
                        if (filter.Operator != 0)
                        {
                            operatorEnum = filter.Operator;
                            if (criteria1 is Array criteria1arr)
                            {
                                criteria1Array = criteria1arr;
                                criteria1 = null;
                            }
                            else
                            {
                                // Criteria 2 must be a string, but its value could be an object (DISPID_VALUE) and pass this filter if we didn't explicitly convert it here.
                                criteria2 = (string)filter.Criteria2;
                            }
                        }
                        _savedFilters.Add(new FilterProperties(worksheet.Name, rangeAddress, columnNumber, operatorEnum, criteria1, criteria1Array, criteria2));
                    }
                    catch (Exception ex)
                    {
                        // A failed column marks the sheet in the error set, but the loop continues
                        // and ShowAllData still runs afterward.
                        WorksheetNamesWithFilterErrors.Add(worksheet.Name);
                        Log.Warn($"Unable to save filter in worksheet {worksheet.Name} at range address {rangeAddress} - {ex}");
                        continue;
                    }
                }

                worksheet.AutoFilter.ShowAllData(); // Un-filter everything
                return count;
            }

            /// <summary>
            /// Restore filters by applying the _view that saved the filters, then deleting it
            /// </summary>
            /// <returns>The number of worksheets that have filters after the view was applied</returns>
            private int RestoreAutoFiltersUsingCustomView()
            {
                // Null when no sheet was filtered or when view creation failed; in that case 0 is
                // returned.
                if(_view == null)
                    return 0;
                
                _view.Show();
                _view.Delete();
                // Counts filtered sheets across the whole active workbook, not only the list given
                // at save time, and RestoreFilters compares this number with _filterCount.
                return _excel.ActiveWorkbook.Worksheets.Cast<Worksheet>().Where(ws => !IsBelreVoSheetName(ws.Name) && WorksheetHasFilters(ws)).Count();
            }

            /// <summary>
            /// Applies all saved filters, filtering the worksheet with the filter attributes stored from when this LEO unfiltered.
            /// </summary>
            /// <returns>The number of fitlers applied</returns>
            private int RestoreAutoFilters()
            {
                int count = 0;
                using (new ExcelDisableScreenUpdate(_excel))
                {
                    foreach (FilterProperties savedFilter in _savedFilters)
                    {
                        // When restoring the filters, we must set screenupdating false, or the display width of the window will change for some reason.
                        // This problem occurred with the _view filters, but it also occurs here, so we avoid it altogether by turning it off.
                        try
                        {
                            // Sheets are looked up by their saved name, so a sheet renamed or
                            // removed since saving throws here, is logged, and is left out of the
                            // count.
                            Worksheet worksheet = _excel.ActiveWorkbook.Worksheets[savedFilter.WorksheetName];
                            // Three call shapes match how the filter was saved: an operator with
                            // scalar criteria, an operator with an array criterion, or no
                            // operator, in which case xlAnd is passed with only the first
                            // criterion.
                            if (savedFilter.FilterOperator != 0)
                            {
                                if (savedFilter.FirstCriteriaArray == null)
                                {
                                    worksheet.Range[savedFilter.RangeAddress].AutoFilter(savedFilter.Offset, savedFilter.FirstCriteria, savedFilter.FilterOperator, savedFilter.SecondCriteria);
                                }
                                else
                                {
                                    worksheet.Range[savedFilter.RangeAddress].AutoFilter(savedFilter.Offset, savedFilter.FirstCriteriaArray, savedFilter.FilterOperator);
                                }
                            }
                            else
                            {
                                worksheet.Range[savedFilter.RangeAddress].AutoFilter(savedFilter.Offset, savedFilter.FirstCriteria, XlAutoFilterOperator.xlAnd);
                            }
                            count++;
                        }
                        catch (Exception ex)
                        {
                            Log.Warn($"Unable to restore filter in worksheet {savedFilter.WorksheetName} at range address {savedFilter.RangeAddress} - {ex}");
                            continue;
                        }            
                    }
                    // Clearing the list means a second restore applies nothing and returns 0.
                    _savedFilters.Clear();
                }

                return count;
            }

            private static bool IsBelreVoSheetName(string sheetName)
            {
                return Constants.BelrevoSheetNames.Contains(sheetName);
            }
            
            private static bool WorksheetHasFilters(Worksheet ws)
            {
                // Both conditions must hold: FilterMode is true only while a filter is hiding rows
                // on the sheet.
                return ws.FilterMode && ws.AutoFilter != null;
            }
            
            /// <summary>
            /// Acts only when something was saved, using the mode chosen in the constructor. The
            /// restore count is compared with _filterCount; a mismatch is logged as an error and as
            /// a usage event naming the workbook. Exceptions are logged and not thrown.
            /// </summary>
            public void RestoreFilters(bool canSetCalcToManual)
            {
                try
                {
                    // The timer callback fills _filtersRestoreTime, and the timer is disposed when
                    // the try block ends.
                    using var logger = new LoggingTimerWithAction("Restore Filters", timing => _filtersRestoreTime = timing);
                    if (_filterCount > 0)
                    {
                        if(canSetCalcToManual)
                            _excel.Calculation = XlCalculation.xlCalculationManual;

                        int sheetRestoredCount = _workbookHasTables ? RestoreAutoFilters() : RestoreAutoFiltersUsingCustomView();
                        if (sheetRestoredCount != _filterCount)
                        {
                            Log.Error("Error restoring autofilters");
                            Log.Usage("LEO", new Dictionary<string, string>()
                            {
                                { "APP", "Microsoft Excel" },
                                { "Action", "AutoFilterRestoreError" },
                                { "Workbook", _excel.ActiveWorkbookName }
                            });
                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.Error("Exception thrown while restoring FilterSaver", ex);
                }
            }
            
            /// <summary>
            /// Any time whose timer callback never ran is reported as 0.
            /// </summary>
            public FilterMetric GetFilterMetrics()
            {
                return new FilterMetric(_filtersSaveTime, _filtersRestoreTime, _filterCount);
            }
        }
    }
