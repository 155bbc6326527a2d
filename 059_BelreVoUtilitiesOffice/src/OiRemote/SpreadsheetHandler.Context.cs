using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Charting;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;
using ChartDetailLevel = BelreVo.Utilities.Office.OiRemote.Excel.Models.ChartDetailLevel;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Wrap excel APIs.
    /// </summary>
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        /// <summary>
        /// Scan the workbook's defined names for references to sheets in the sheetNameReferenceDictionary,
        /// marking those sheets as referenced and decrementing unreferencedCount.
        /// </summary>
        /// <remarks>
        /// Named ranges within a sheet are scoped to that sheet, so the sheet containing a given name is
        /// treated as the name's source. References whose worksheet matches the name's own containing sheet
        /// (and unqualified references, which also resolve to the name's containing sheet) are therefore ignored.
        /// </remarks>
        private void ScanNamedRangesForReferences(Workbook workbook, Dictionary<string, bool> sheetNameReferenceDictionary, ref int unreferencedCount)
        {
            // Stops scanning once every sheet in the dictionary has been marked, because there is
            // nothing left to find. If the count is already zero on entry, no names are read.
            foreach (Name definedName in workbook.Names)
            {
                if (unreferencedCount == 0)
                {
                    break;
                }
                // Only a RefersTo that contains "!" can name another sheet. Constants and
                // unqualified references are skipped without being parsed.
                var nameValue = definedName.RefersTo?.ToString();
                if (string.IsNullOrEmpty(nameValue) || !nameValue.Contains("!"))
                {
                    continue;
                }
                var containingSheetName = (definedName.Parent as Worksheet)?.Name; //null for workbook-scoped names
                try
                {
                    // A failure on one name is logged and the scan moves on, so one bad definition
                    // cannot hide references made by the remaining names.
                    CheckFormulaForReferences(nameValue, containingSheetName, sheetNameReferenceDictionary, ref unreferencedCount);
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Failed to process named range '" + definedName.Name + "'", ex);
                }
            }
        }

        /// <summary>
        /// Parse a formula or named-range reference string for range tokens and mark any referenced
        /// sheets (other than sourceSheetName) as referenced in the sheet-name dictionary.
        /// Works with any formula-like string: an Excel formula, a named range's RefersTo, etc.
        /// </summary>
        private static void CheckFormulaForReferences(string formula, string sourceSheetName, Dictionary<string, bool> sheetNameReferenceDictionary, ref int unreferencedCount)
        {
            // Only tokens of subtype Range can carry a sheet qualifier. Operators, functions and
            // literals are dropped before any address is parsed.
            var rangeTokens = new ExcelFormula(formula)
                .Where(t => t.Subtype == ExcelFormulaTokenSubtype.Range)
                .Select(t => t.Value);
            foreach (var rangeToken in rangeTokens)
            {
                try
                {
                    var address = new RangeReferenceAddress(rangeToken);
                    // A sheet is counted only on its first false-to-true transition. Repeated
                    // references, the source sheet itself, and sheets missing from the dictionary
                    // leave unreferencedCount unchanged. For example, with three unmarked sheets,
                    // "=Sheet2!A1+Sheet2!B1" lowers the count from 3 to 2, not 1.
                    if (!string.IsNullOrEmpty(address.WorksheetName)
                        && address.WorksheetName != sourceSheetName
                        && sheetNameReferenceDictionary.TryGetValue(address.WorksheetName, out var referenced)
                        && !referenced)
                    {
                        sheetNameReferenceDictionary[address.WorksheetName] = true;
                        unreferencedCount--;
                    }
                }
                catch (Exception ex)
                {
                    // An unparseable token is logged and skipped so the remaining tokens of the
                    // same formula are still checked.
                    OfficeLogger.Error("Failed to get value from range token '" + rangeToken + "'", ex);
                }
            }
        }

        public string GetCalculationMode()
        {
            try
            {
                // Every value Excel reports is mapped to one of three strings. Any other value
                // reaches the default branch and is rethrown below, wrapped with the message.
                switch (_excelInteropApp.Calculation)
                {
                    case XlCalculation.xlCalculationManual:
                        return CalculationModeManual;
                    case XlCalculation.xlCalculationAutomatic:
                        return CalculationModeAutomatic;
                    case XlCalculation.xlCalculationSemiautomatic:
                        return CalculationModeAutomaticExceptTables;
                    default:
                        throw new InvalidOperationException("Unsupported XlCalculation mode returned by Excel");
                }
            }
            catch (Exception ex)
            {
                // The unsupported-mode exception raised above is also wrapped here, so callers
                // always receive an InvalidOperationException.
                throw new InvalidOperationException("Unable to get calculation mode: " + ex.Message, ex);
            }
        }

        public SetCalculationModeResult SetCalculationMode(CalculationMode calculationMode)
        {
            try
            {
                // Failures come back inside the result object rather than being thrown. Callers
                // must check the result for an error message.
                if (_excelInteropApp.ActiveWorkbook == null)
                {
                    return new SetCalculationModeResult("Could not set calculation mode because there is no active workbook.");
                }
                XlCalculation xlCalculation;
                switch (calculationMode)
                {
                    case CalculationMode.Automatic:
                        xlCalculation = XlCalculation.xlCalculationAutomatic;
                        break;
                    case CalculationMode.AutomaticExceptTables:
                        xlCalculation = XlCalculation.xlCalculationSemiautomatic;
                        break;
                    case CalculationMode.Manual:
                        xlCalculation = XlCalculation.xlCalculationManual;
                        break;
                    default:
                        // Unknown enum values, such as an integer cast to CalculationMode, are
                        // reported as a failed result and leave Calculation untouched.
                        return new SetCalculationModeResult($"Invalid calculation mode: {calculationMode}");
                }
                _excelInteropApp.Calculation = xlCalculation;
                return new SetCalculationModeResult();
            }
            catch (Exception ex)
            {
                return new SetCalculationModeResult("Unable to set calculation mode: " + ex.Message);
            }
        }

        public void ApplicationCalculate(string calculationType = null)
        {
            try
            {
                // A null argument and "recalculate" both perform a normal recalculation. Matching
                // is case-sensitive, so "Full" falls through to the default branch.
                switch (calculationType)
                {
                    case null:
                    case "recalculate":
                        _excelInteropApp.Calculate();
                        break;
                    case "full":
                        _excelInteropApp.CalculateFull();
                        break;
                    case "fullRebuild":
                        _excelInteropApp.CalculateFullRebuild();
                        break;
                    default:
                        // This ArgumentException is caught below and rethrown as an
                        // InvalidOperationException.
                        throw new ArgumentException("Unknown calculation type");
                }
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Unable to perform calculation: " + ex.Message, ex);
            }
        }

        //////////////////////////////////////////////////////////////////////
        #region excel interface methods to be wrapped
        //////////////////////////////////////////////////////////////////////

        public string GetActiveCellAddress()
        {
            try
            {
                return _excelInteropApp.ActiveCell.GetFirstCellAddress();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error( "SpreadsheetHandler: Unable to get active cell address", ex);
                // On failure this returns an empty string instead of throwing, so callers cannot
                // tell a failure apart from an empty address.
                return "";
            }
        }

        public RangeReferenceAddress GetSelectedAddressRange()
        {
            var activeSheet = _excelInteropApp.ActiveSheet as Worksheet;
            var selection = _excelInteropApp.ActiveWindow.Selection;
            if (selection == null)
            {
                throw new ExcelSelectionInvalidException("No active selection is available.");
            }
            // A selection that is not a Range, such as a shape or chart, is rejected here.
            var selectionRange = selection as Range;
            if (selectionRange == null)
            {
                throw new ExcelSelectionInvalidException("Only cell ranges are supported.");
            }
            // Both row and column are requested as absolute, which is why ReferenceType is fixed
            // to "absolute".
            var address = selectionRange.get_Address(true, true);
            return new RangeReferenceAddress()
            {
                Address = address,
                ReferenceType = "absolute",
                WorksheetName = activeSheet.Name
            };
        }

        /// <summary>
        /// Get a description of the current workbook (if there is one) and, if a sheet is active, 
        /// the active sheet, and if there is a cell range selection, the current range.
        /// </summary>
        /// <returns>ActiveddExcelContext object.</returns>
        public ActiveExcelContext GetActiveExcelContext()
        {
            var app = new ExcelApplication(_excelInteropApp);
            var workbook = app.ActiveWorkbook;
            var context = new ActiveExcelContext()
            {
                WorkbookName = workbook?.Name,
                OpenExcelId = workbook != null ? WorkbookHelper.GetOpenExcelId(workbook) : null,
                IsBusy = app.AppIsBusy,
                IsInEditMode = app.IsInEditMode,
            };
            // With no workbook open, only the workbook-independent fields are set. The sheet and
            // the selection stay unset.
            if (workbook == null)
            {
                return context;
            }

            // The sheet lookup and the selection lookup are guarded separately, so a failure in
            // one still lets the other fill the context.
            try
            {
                // Sheet types other than Worksheet or Chart leave ActiveSheet unset.
                switch (app.ActiveSheet)
                {
                    case Worksheet activeWorksheet:
                        context.ActiveSheet = GetSheet(activeWorksheet);
                        break;
                    case Chart activeChart:
                        context.ActiveSheet = GetSheet(activeChart);
                        break;
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Failed to get active sheet", ex);
            }
            try
            {
                var selection = app.Selection;
                if (selection != null)
                {
                    switch (selection)
                    {
                        case Range range:
                            context.Selection = new WorkbookRange(range);
                            break;
                        case OLEObject oLEObject:
                            context.Selection = new WorkbookOleObject(oLEObject, null);
                            break;
                        default:
                            // A selection that is neither a Range nor an OLEObject is treated as a
                            // chart if one is active. Otherwise it is probed for a shape range.
                            Chart activeChart = null;
                            activeChart = app.ActiveChart;
                            if (activeChart != null)
                            {
                                context.Selection = new ChartInfo(activeChart, null, ChartDetailLevel.Summary);
                            }
                            else
                            {
                                context.Selection = TryBuildShapeSelectionDto(selection);
                            }
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Failed to get selection", ex);
            }
            return context;
        }

        /// <summary>
        /// The selection is dynamic because its COM type is unknown here. Objects without a
        /// ShapeRange throw, which is logged and gives null.
        /// </summary>
        private static WorkbookShapeRange TryBuildShapeSelectionDto(dynamic selection)
        {
            try
            {
                // All pictures and other images are shapes
                ShapeRange shapeRange = selection.ShapeRange;
                // An empty shape range yields null rather than an empty DTO.
                if (shapeRange == null || shapeRange.Count == 0)
                {
                    return null;
                }
                return new WorkbookShapeRange(shapeRange);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Failed to make WorkbookShapeRange", ex);
                return null;
            }
        }

        #endregion //excel interface methods to be wrapped

        /// <summary>
        /// Adds a filter to the specified range.
        /// </summary>
        /// <param name="address">Reference to the range.</param>
        /// <param name="options">Additional options specifying which columns to filter and with which values.</param>
        /// <returns>Result data for adding a filter.</returns>
        public AddFilterResult AddFilter(RangeReferenceAddress address, AddFilterOptions options = null)
        {
            try
            {
                // This check runs before any range is resolved, so no workbook state is touched
                // while Excel is busy or in edit mode.
                ThrowIfBusyOrInEditMode(new BelreVo.Utilities.Office.Excel.ExcelApplication(_excelInteropApp));

                Range range = GetRangeFromReferenceAddress(address);

                var rangeWorksheet = range.Worksheet;

                // Only a single-row range is widened, so a multi-row range is filtered exactly as
                // it was given.
                if (range.Rows.Count == 1)
                {
                    //If the range is only one row the entire used range below it will be selected.
                    range = range.CurrentRegion;
                }

                //AddFilter requires a header row plus at least one row of data below it;
                //otherwise Excel throws a generic COM error. Catch it ourselves with an actionable message.
                if (range.Rows.Count < 2)
                {
                    return new AddFilterResult(false,
                        $"Cannot apply a filter to '{range.get_Address()}': the range has no data rows. Add a header row and at least one row of data before filtering.");
                }

                var filters = options?.Filters;
                if (filters?.Length > 0)
                {
                    //Validate every filter's ColumnOffset against the filterable range before touching any autofilter state,
                    //so an invalid request fails with an actionable message instead of a raw "Value does not fall within the expected range." from Excel.
                    foreach (var filter in filters)
                    {
                        // A null filter or a missing ColumnOffset defaults to column 1, matching
                        // the default used when the filters are applied below.
                        var preCheckColumnOffset = filter?.ColumnOffset ?? 1;
                        if (filter?.FilterValues == null || filter.FilterValues.Length == 0)
                        {
                            return new AddFilterResult(false,
                                $"The filter for column {preCheckColumnOffset} has no filter values.");
                        }
                        // ColumnOffset is 1-based relative to the range. For example, a range of
                        // B2:D10 has 3 columns, so only 1 to 3 are accepted, and 1 means column B.
                        if (preCheckColumnOffset < 1 || preCheckColumnOffset > range.Columns.Count)
                        {
                            return new AddFilterResult(false,
                                $"columnOffset {preCheckColumnOffset} is outside the filterable range '{range.get_Address()}', " +
                                $"which has {range.Columns.Count} column(s).");
                        }
                    }
                    //If the autofilter is already enabled, reset it first. Otherwise a range collision might occur.
                    if (rangeWorksheet.AutoFilterMode)
                    {
                        // Validation finishes before this point, so an invalid request leaves any
                        // existing autofilter in place.
                        rangeWorksheet.AutoFilterMode = false;
                    }
                    // A null filter cannot reach this point, because the validation loop already
                    // rejected null or empty FilterValues. That is why filter.FilterValues is
                    // dereferenced without a check.
                    foreach (var filter in filters)
                    {
                        //Autofilter applies relative to the range, so if no offset specified, the first column the range is used.
                        var columnOffset = filter?.ColumnOffset ?? 1;
                        var filterValues = filter.FilterValues;
                        // A single value becomes an "=value" criterion with xlAnd. Several values
                        // are passed as an object array with xlFilterValues.
                        if (filterValues.Length == 1) //One value filter has a bit different way of filtering.
                        {
                            string valueFilter = $"={filterValues[0]}";
                            range.AutoFilter(columnOffset, valueFilter, XlAutoFilterOperator.xlAnd);
                        }
                        else
                        {
                            object[] valuesOfFilterArray = filterValues.Cast<object>().ToArray();
                            range.AutoFilter(columnOffset, valuesOfFilterArray,
                                XlAutoFilterOperator.xlFilterValues);
                        }
                    }
                }
                else //When no filters, we automatically filter on each header's drop-down. The default behavior in Excel is to filter the first autofilter's header.
                {
                    //If the autofilter is already enabled, reset it first. Otherwise a range collision might occur.
                    if (rangeWorksheet.AutoFilterMode) 
                    {
                        rangeWorksheet.AutoFilterMode = false;
                    }
                    //Add a filter into the first column's header with the dropdown visible.
                    range.AutoFilter(1, Type.Missing, XlAutoFilterOperator.xlAnd, Type.Missing, true);
                }
                return new AddFilterResult(true);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Error adding filter:", e);
                // Every exception is logged and returned as a failed result, so this method does
                // not throw for Excel errors.
                return new AddFilterResult(false, e.Message);
            }
        }
    }
}
