using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        /// <summary>
        /// Returns one flag per input item, in input order, so callers can match each result to its
        /// request by index. The edit-mode and busy checks run before the loop and are not caught,
        /// so they throw to the caller and no item is processed.
        /// </summary>
        public IList<bool> ResizeExcelElements(IList<ResizeElementInput> data)
        {
            var app = new ExcelApplication(_excelInteropApp);

            if (app.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode when resizing elements.");
            }

            if (app.AppIsBusy)
            {
                throw new ExcelAppIsBusyException("Excel application is busy and cannot resize elements.");
            }

            // Setting UseStandardHeight or UseStandardWidth to true resets the row or column to
            // the sheet's standard size. It does not fit the size to the content.
            const bool value = true;
            var resultFlag = new List<bool>();

            // Each item has its own try/catch, so one bad item adds false for itself and the
            // remaining items still run.
            foreach (var resize in data)
            {
                try
                {
                    var targetWorkbook = GetTargetWorkbook(resize.ResizeTarget.WorkbookName);
                    // With no worksheet name, the workbook's currently active sheet is used.
                    dynamic sheetItem = targetWorkbook.ActiveSheet;

                    if (!string.IsNullOrEmpty(resize.ResizeTarget.WorksheetName))
                    {
                        var sheetObj = targetWorkbook.Sheets.GetByNameOrDefault(resize.ResizeTarget.WorksheetName);
                        if (sheetObj == null)
                        {
                            throw new ExcelSheetNotFoundException($"Sheet {resize.ResizeTarget.WorksheetName} does not exist");
                        }

                        // Chart sheets have no rows or columns to resize, so a named chart sheet
                        // is rejected for this item.
                        if (sheetObj is Chart)
                        {
                            throw new ExcelSheetInvalidException($"Sheet {resize.ResizeTarget.WorksheetName} is a Chart");
                        }

                        sheetItem = (Worksheet)sheetObj;
                    }

                    var targetAddress = resize.ResizeTarget.Address;

                    if (resize.ResizeAxis == ResizeElementInput.AxisType.ROW)
                    {
                        // The address is passed to the Rows indexer as it is. An address Excel
                        // cannot resolve throws, and the catch below records false.
                        dynamic rowItem = sheetItem.Rows[targetAddress];
                        switch (resize.ResizeMode)
                        {
                            case ResizeElementInput.Mode.ABSOLUTE:
                                // RowHeight is in points, while ColumnWidth below is in character
                                // widths of the standard font. The same AbsoluteSize therefore
                                // means different units on each axis.
                                rowItem.RowHeight = resize.AbsoluteSize;
                                break;
                            case ResizeElementInput.Mode.FIT:
                                // AutoFit sizes the rows to their current content.
                                rowItem.AutoFit();
                                break;
                            case ResizeElementInput.Mode.AUTO:
                                rowItem.UseStandardHeight = value;
                                break;
                            default:
                                throw new ArgumentException("Unknown resize mode");
                        }
                    }
                    else if (resize.ResizeAxis == ResizeElementInput.AxisType.COL)
                    {
                        dynamic colItem = sheetItem.Columns[targetAddress];
                        switch (resize.ResizeMode)
                        {
                            case ResizeElementInput.Mode.ABSOLUTE:
                                colItem.ColumnWidth = resize.AbsoluteSize;
                                break;
                            case ResizeElementInput.Mode.FIT:
                                colItem.AutoFit();
                                break;
                            case ResizeElementInput.Mode.AUTO:
                                colItem.UseStandardWidth = value;
                                break;
                            default:
                                throw new ArgumentException("Unknown resize mode");
                        }
                    }

                    resultFlag.Add(true);
                }
                catch (Exception ex)
                {
                    // The exception message goes into the log only; the caller receives just false
                    // for this item.
                    OfficeLogger.Error($"Failed to resize {resize.ResizeAxis} {resize.ResizeTarget}: {ex.Message}", ex);

                    resultFlag.Add(false);
                }
            }

            return resultFlag;
        }

        /// <summary>
        /// Hides one or more full rows in Excel
        /// </summary>
        /// <param name="address">The address containing the rows to hide</param>
        /// <returns>Result indicating whether the hiding was successful</returns>
        public Excel.Models.HideRowsResult HideRows(RangeReferenceAddress address)
        {
            try
            {
                // This check runs inside the try, so a busy application or edit mode comes back as
                // a failed result rather than an exception. The same pattern holds for the other
                // hide, show, group and ungroup methods.
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                // EntireRow widens the address to full rows. For example, "B3:C5" hides rows 3 to
                // 5 completely.
                range.EntireRow.Hidden = true;

                return new Excel.Models.HideRowsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error hiding rows", null);
                return new Excel.Models.HideRowsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Hides one or more full columns in Excel
        /// </summary>
        /// <param name="address">The address containing the columns to hide</param>
        /// <returns>Result indicating whether the hiding was successful</returns>
        public Excel.Models.HideColumnsResult HideColumns(RangeReferenceAddress address)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                // EntireColumn widens the address to full columns. For example, "B3:C5" hides
                // columns B and C completely.
                range.EntireColumn.Hidden = true;

                return new Excel.Models.HideColumnsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error hiding columns", null);
                return new Excel.Models.HideColumnsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Shows one or more hidden full rows in Excel
        /// </summary>
        /// <param name="address">The address containing the rows to show</param>
        /// <returns>Result indicating whether the showing was successful</returns>
        public Excel.Models.ShowRowsResult ShowRows(RangeReferenceAddress address)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                range.EntireRow.Hidden = false;

                return new Excel.Models.ShowRowsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error showing rows", null);
                return new Excel.Models.ShowRowsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Shows one or more hidden full columns in Excel
        /// </summary>
        /// <param name="address">The address containing the columns to show</param>
        /// <returns>Result indicating whether the showing was successful</returns>
        public Excel.Models.ShowColumnsResult ShowColumns(RangeReferenceAddress address)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                range.EntireColumn.Hidden = false;

                return new Excel.Models.ShowColumnsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error showing columns", null);
                return new Excel.Models.ShowColumnsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Groups one or more full rows in Excel
        /// </summary>
        /// <param name="address">The address containing the rows to group</param>
        /// <returns>Result indicating whether the grouping was successful</returns>
        public Excel.Models.GroupRowsResult GroupRows(RangeReferenceAddress address)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                // Type.Missing leaves the four optional COM arguments of Group unset.
                range.Rows.Group(Type.Missing, Type.Missing, Type.Missing, Type.Missing);

                return new Excel.Models.GroupRowsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error grouping rows", ex);
                return new Excel.Models.GroupRowsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Ungroups one or more previously grouped rows in Excel
        /// </summary>
        /// <param name="address">The address containing the rows to ungroup</param>
        /// <returns>Result indicating whether the ungrouping was successful</returns>
        public Excel.Models.UngroupRowsResult UngroupRows(RangeReferenceAddress address)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                // Ungrouping rows that have no outline level makes Excel throw, which is reported
                // as a failed result.
                range.Rows.Ungroup();

                return new Excel.Models.UngroupRowsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error ungrouping rows", ex);
                return new Excel.Models.UngroupRowsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Groups one or more full columns in Excel
        /// </summary>
        /// <param name="address">The address containing the columns to group</param>
        /// <returns>Result indicating whether the grouping was successful</returns>
        public Excel.Models.GroupColumnsResult GroupColumns(RangeReferenceAddress address)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                range.Columns.Group(Type.Missing, Type.Missing, Type.Missing, Type.Missing);

                return new Excel.Models.GroupColumnsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error grouping columns", ex);
                return new Excel.Models.GroupColumnsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Ungroups one or more previously grouped columns in Excel
        /// </summary>
        /// <param name="address">The address containing the columns to ungroup</param>
        /// <returns>Result indicating whether the ungrouping was successful</returns>
        public Excel.Models.UngroupColumnsResult UngroupColumns(RangeReferenceAddress address)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                range.Columns.Ungroup();

                return new Excel.Models.UngroupColumnsResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error ungrouping columns", ex);
                return new Excel.Models.UngroupColumnsResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Freezes or unfreezes panes in the active worksheet
        /// </summary>
        /// <param name="freezePaneMode">Indicates whether to freeze or unfreeze panes</param>
        /// <param name="options">The options used when freezing or unfreezing panes</param>
        /// <returns>Result indicating whether the freeze/unfreeze operation was successful</returns>
        public Excel.Models.FreezeUnfreezePanesResult SetFreezePanes(
            Excel.Models.FreezePaneMode freezePaneMode,
            Excel.Models.FreezeUnfreezePanesOptions options = null)
        {
            try
            {
                var app = new ExcelApplication(_excelInteropApp);

                ThrowIfBusyOrInEditMode(app);

                // Validate freeze pane parameters
                ValidateFreezeOptions(freezePaneMode, options);

                // Get the target workbook and worksheet
                var targetWorkbook = GetTargetWorkbook(options?.WorkbookName);
                // A missing workbook returns an error result instead of throwing, so the outer
                // catch and its log entry are skipped.
                if (targetWorkbook == null)
                {
                    return new Excel.Models.FreezeUnfreezePanesResult($"Workbook '{options?.WorkbookName}' not found.");
                }

                var targetWorksheet = GetTargetWorksheet(targetWorkbook, options?.WorksheetName);
                if (targetWorksheet == null)
                {
                    return new Excel.Models.FreezeUnfreezePanesResult(
                        $"Worksheet '{options?.WorksheetName}' not found in workbook '{targetWorkbook.Name}'.");
                }

                // Freeze panes belong to a window, not a sheet, so a workbook without a window
                // cannot be frozen or unfrozen.
                if (targetWorkbook.Windows.Count == 0)
                {
                    return new Excel.Models.FreezeUnfreezePanesResult("No window found for the target workbook.");
                }

                // Store the currently active sheet and window to restore later
                var windowToRestore = _excelInteropApp.ActiveWindow;
                // Both the application-wide active sheet and the target workbook's own active
                // sheet are captured. Activating the target changes both, and the finally block
                // restores each one.
                object currentActiveSheet = _excelInteropApp.ActiveSheet;
                object targetActiveSheet = targetWorkbook.ActiveSheet;

                // The original value is kept so the finally block can restore it even if the
                // operation throws.
                var originalScreenUpdating = _excelInteropApp.ScreenUpdating;

                try
                {
                    // Disable screen updating during operation
                    _excelInteropApp.ScreenUpdating = false;

                    // Activate the target worksheet
                    targetWorksheet.Activate();

                    // Verify we're on the correct sheet
                    if (app.ActiveSheet != (object)targetWorksheet)
                    {
                        // The freeze settings are applied to whatever window is active. Continuing
                        // on the wrong sheet would freeze the wrong sheet.
                        throw new InvalidOperationException("Failed to activate the target worksheet.");
                    }

                    // Get the active window after activation - this checks if the window is active
                    var freezeTargetWindow = _excelInteropApp.ActiveWindow;
                    // The active window is read again after activation, because it is the window
                    // showing the target sheet. This may differ from the window captured before.
                    if (freezeTargetWindow == null)
                    {
                        throw new InvalidOperationException(
                            "Failed to get the active window after activating the workbook.");
                    }

                    // Validation has already rejected unknown modes, so this default acts as a
                    // second guard.
                    switch (freezePaneMode)
                    {
                        case Excel.Models.FreezePaneMode.Freeze:
                            PerformFreeze(freezeTargetWindow, options);
                            break;
                        case Excel.Models.FreezePaneMode.Unfreeze:
                            PerformUnfreeze(freezeTargetWindow);
                            break;
                        default:
                            throw new ArgumentException($"Unsupported freeze pane mode: {freezePaneMode}", nameof(freezePaneMode));
                    }

                    // The finally block still runs after this return, so the user's sheet and
                    // window are restored before the result reaches the caller.
                    return new Excel.Models.FreezeUnfreezePanesResult();
                }
                finally
                {
                    // Restore the originally active worksheet and window
                    try
                    {
                        // Restore order matters. First the target workbook's own active sheet,
                        // then the sheet that was active application-wide, then the window.
                        // Whatever is activated last is what the user ends up seeing.
                        if (targetActiveSheet != targetWorksheet)
                        {
                            ((dynamic)targetActiveSheet).Activate();
                        }
                        if (currentActiveSheet != targetActiveSheet)
                        {
                            ((dynamic)currentActiveSheet).Activate();
                        }
                        // Restore original window if it was different
                        if (windowToRestore != null && _excelInteropApp.ActiveWindow != windowToRestore)
                        {
                            // The window is activated after the sheets because activating a sheet
                            // can switch the active window.
                            windowToRestore.Activate();
                        }
                    }
                    catch (Exception restoreEx)
                    {
                        // Restore failures are only logged, so they never turn a completed freeze
                        // or unfreeze into a failed result.
                        OfficeLogger.Error("Error restoring active sheet and window:", restoreEx);
                    }

                    // Restore screen updating
                    _excelInteropApp.ScreenUpdating = originalScreenUpdating;
                }
            }
            catch (Exception ex)
            {
                // Validation errors, activation failures and COM errors all end up here as a
                // failed result carrying the message.
                OfficeLogger.Error("Error setting freeze panes:", ex);
                return new Excel.Models.FreezeUnfreezePanesResult($"Error setting freeze panes: {ex.Message}");
            }
        }

        /// <summary>
        /// Validates the freeze options
        /// </summary>
        private void ValidateFreezeOptions(Excel.Models.FreezePaneMode freezePaneMode,
            Excel.Models.FreezeUnfreezePanesOptions options)
        {
            switch (freezePaneMode)
            {
                case Excel.Models.FreezePaneMode.Freeze:
                    // Options may be null for unfreeze but never for freeze.
                    if (options == null || !options.Row.HasValue)
                    {
                        throw new ArgumentException("Row is required when freezing panes.", nameof(options));
                    }
                    if (options == null || !options.Column.HasValue)
                    {
                        throw new ArgumentException("Column is required when freezing panes.", nameof(options));
                    }
                    // Zero is allowed. A zero Row or Column means nothing is frozen along that
                    // axis, so Row 2 with Column 0 freezes only the top two rows.
                    if (options.Row < 0 || options.Column < 0)
                    {
                        throw new ArgumentException("Row and column must be non-negative.", nameof(options));
                    }
                    break;
                case Excel.Models.FreezePaneMode.Unfreeze:
                    // No validation needed for unfreeze mode
                    break;
                default:
                    throw new ArgumentException($"Unsupported freeze pane mode: {freezePaneMode}", nameof(freezePaneMode));
            }
        }

        /// <summary>
        /// Performs the freeze operation
        /// </summary>
        private void PerformFreeze(Window targetWindow, Excel.Models.FreezeUnfreezePanesOptions options)
        {
            // First, ensure panes are not currently frozen
            // if they are frozen, unfreeze them first
            if (targetWindow.FreezePanes)
            {
                // Panes are unfrozen first so the new split is applied to a clean window rather
                // than on top of an existing frozen layout.
                targetWindow.FreezePanes = false;
            }

            // Set the split position to the requested column and row. The split is measured from
            // the visible top-left cell, so the window is scrolled to the first row and column.
            targetWindow.ScrollRow = 1;
            targetWindow.ScrollColumn = 1;
            targetWindow.SplitColumn = options.Column.Value;
            targetWindow.SplitRow = options.Row.Value;

            // Enable freeze panes
            targetWindow.FreezePanes = true;
        }

        /// <summary>
        /// Performs the unfreeze operation
        /// </summary>
        private void PerformUnfreeze(Window targetWindow)
        {
            // First, reset the split to 0,0 to clear any existing split
            targetWindow.SplitColumn = 0;
            // Both splits are cleared before freezing is turned off, so no plain split bar is left
            // behind in the window.
            targetWindow.SplitRow = 0;

            // Disable freeze panes
            targetWindow.FreezePanes = false;
        }

        /// <summary>
        /// Modifies shapes (pictures and table objects/charts) in Excel based on provided modifications.
        /// </summary>
        /// <param name="modifications">Array of shape modifications to apply.</param>
        /// <returns>List of errors encountered during modification.</returns>
        public List<ModifyShapeError> ModifyShapes(ModifyShape[] modifications)
        {
            var errors = new List<ModifyShapeError>();

            // Null or empty input returns an empty error list before the busy and edit checks, so
            // it succeeds even while Excel is busy.
            if (modifications == null || modifications.Length == 0)
            {
                return errors;
            }

            // Unlike the single-range methods, this check is not caught. A busy application or
            // edit mode throws to the caller instead of being added to the error list.
            ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

            foreach (var modification in modifications)
            {
                // Each modification adds any failures to the shared list, so an empty result means
                // every modification was applied.
                ApplyShapeModification(modification, errors);
            }

            return errors;
        }
    }
}
