/*
 * Drives a live Excel instance through the shared `_excelInteropApp`: it selects shapes, lists
 * tables and pivot tables, builds what-if data tables, captures generic undo state, and lists,
 * adds, activates and opens workbooks. Several operations first wrap the interop app in an
 * ExcelApplication and call ThrowIfBusyOrInEditMode before touching Excel. Most methods catch
 * exceptions and return a result object carrying the message. GetTables, GetOpenWorkbooks,
 * AddWorkbook and GetWorkbookConnections let exceptions reach the caller instead. BeginUndo and
 * EndUndo share one lazily created undo controller cached in `_undoRedoController`, so the capture
 * and the later SetGenericUndo go through the same instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using Microsoft.Office.Interop.Excel;
using DMInterfaces;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Handles Excel spreadsheet operations.
    /// </summary>
    public partial class SpreadsheetHandler : Interfaces.ISpreadsheetHandler
    {
        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.SelectShapes(Excel.Models.SelectShapesInput)"/>
        public SelectShapesResult SelectShapes(SelectShapesInput input)
        {
            // Every exception in this block becomes a failed result with its message, including
            // the ExcelShapeNotFoundException thrown for a missing ID.
            try
            {
                if (input == null)
                {
                    return new SelectShapesResult("Input cannot be null.");
                }
                // An empty list is rejected here, so shapesToSelect[0] below always exists.
                if (input.ShapeIds == null || input.ShapeIds.Count == 0)
                {
                    return new SelectShapesResult("At least one shape ID is required.");
                }

                var excelApp = new ExcelApplication(_excelInteropApp);
                ThrowIfBusyOrInEditMode(excelApp);
                var targetWorkbook = GetTargetWorkbook(input.WorkbookName);
                var targetSheet = WorkbookHelper.GetTargetSheet(targetWorkbook, input.SheetName);

                var shapesToSelect = new List<Shape>();
                // All IDs are resolved before anything is selected, so one missing ID aborts the
                // whole call with no partial selection. A duplicate ID is added to the list twice.
                foreach (var shapeId in input.ShapeIds)
                {
                    var shape = ExcelShapeFinder.FindShape(shapeId, targetSheet.Shapes);
                    if (shape == null)
                    {
                        throw new ExcelShapeNotFoundException(shapeId);
                    }

                    shapesToSelect.Add(shape);
                }

                // Verify all shapes are in the same group
                var shapesAreInSameGroup = ExcelShapeFinder.ShapesAreInSameGroup(input.ShapeIds, targetSheet.Shapes);

                // Don't allow selecting shape(s) that modifies Excel's grouping
                if (!shapesAreInSameGroup)
                {
                    return new SelectShapesResult(
                        "Cannot select shapes. All shapes must be within the same group or be at sheet level.");
                }

                // If we got here, all shapes exist and are in the same group
                targetWorkbook.Activate();
                // Workbook and sheet are activated before any Select call, because Excel applies a
                // selection to the active sheet.
                targetSheet.Activate();

                // The first Select uses the default replace behaviour and clears the current
                // selection; Select(false) then extends it. With IDs [a, b, c], a replaces the
                // selection and b and c are added to it.
                shapesToSelect[0].Select();
                for (var i = 1; i < shapesToSelect.Count; i++)
                {
                    shapesToSelect[i].Select(false);
                }

                return new SelectShapesResult();
            }
            catch (Exception ex)
            {
                return new SelectShapesResult(ex.Message);
            }
        }

        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.GetTables(Excel.Models.GetTablesOptions)" />
        public List<IWorkbookObject> GetTables(GetTablesOptions options)
        {
            var wb = GetTargetWorkbook(options?.WorkbookName);
            var excelApp = new ExcelApplication(_excelInteropApp);
            ThrowIfBusyOrInEditMode(excelApp);
            var results = new List<IWorkbookObject>();
            // Results are collected sheet by sheet, with each sheet's list tables before its pivot
            // tables. Chart sheets are skipped because the code takes tables only from worksheets.
            foreach (var sheet in wb.Sheets)
            {
                if (sheet is Chart)
                {
                    continue;
                }

                var worksheet = sheet as Worksheet;
                results.AddRange(GetWorkbookTablesFromSheet(worksheet));
                results.AddRange(GetPivotTablesFromSheet(worksheet));
            }

            return results;
        }

        private static IEnumerable<IWorkbookObject> GetWorkbookTablesFromSheet(Worksheet worksheet)
        {
            var output = new List<IWorkbookObject>();
            // Each table is wrapped on its own, so a failure is logged and skipped without losing
            // the other tables.
            foreach (ListObject listObject in worksheet.ListObjects)
            {
                try
                {
                    var tableObject = new WorkbookTable(listObject, worksheet.Name);
                    output.Add(tableObject);
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Failed to process table on sheet", ex);
                }
            }

            return output;
        }

        private static IEnumerable<IWorkbookObject> GetPivotTablesFromSheet(Worksheet worksheet)
        {
            var output = new List<IWorkbookObject>();
            // PivotTables() called with no index returns the whole collection, which is enumerated
            // late-bound through dynamic.
            dynamic pivotTables = worksheet.PivotTables();
            foreach (dynamic pTable in pivotTables)
            {
                // This runtime conversion from dynamic sits outside the try, so a failure here
                // aborts the whole GetTables call rather than being logged and skipped.
                PivotTable pivotTable = pTable;
                try
                {
                    var prop = new WorkbookPivotTable(pivotTable, worksheet.Name);
                    output.Add(prop);
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Failed to process pivot table", ex);
                }
            }

            return output;
        }

        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.CreateDataTable(Excel.Models.CreateDataTableOptions)" />
        public SimpleSuccessResponse CreateDataTable(CreateDataTableOptions options)
        {
            // Any exception here is logged and returned as a false response.
            try
            {
                // Check that at least one of RowInputCell or ColumnInputCell is provided
                if (options.ColumnInputCell == null && options.RowInputCell == null)
                {
                    return new SimpleSuccessResponse(
                        false,
                        "At least one of RowInputCell or ColumnInputCell must be provided."
                    );
                }

                var excelApp = new ExcelApplication(_excelInteropApp);
                ThrowIfBusyOrInEditMode(excelApp);

                // TableArea is the block that receives the data table; both input cells are
                // resolved with the same address helper.
                var range = GetRangeFromReferenceAddress(options.TableArea);
                
                // Type.Missing tells COM the optional argument is omitted, which gives a
                // one-variable table. For example, with only ColumnInputCell set the call becomes
                // Table(Missing, columnCell).
                object rowInputCell = options.RowInputCell == null
                    ? Type.Missing
                    : GetRangeFromReferenceAddress(options.RowInputCell);

                object columnInputCell = options.ColumnInputCell == null
                    ? Type.Missing
                    : GetRangeFromReferenceAddress(options.ColumnInputCell);

                // Create the data table using Excel's Table method
                range.Table(rowInputCell, columnInputCell);

                return new SimpleSuccessResponse(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Failed to create data table", ex);
                return new SimpleSuccessResponse(false, ex.Message);
            }
        }

        /// <summary>
        /// Creates the controller on first use and caches it in `_undoRedoController`. If the
        /// factory returns null, nothing is cached and the next call tries again.
        /// </summary>
        private IRedoUndoController GetOrCreateUndoController()
        {
            if (_undoRedoController == null)
            {
                _undoRedoController = Office.DMFactory.Factory.GetUndoRedoController(_excelInteropApp);
            }
            return _undoRedoController;
        }

        /// <summary>
        /// Validates the arguments, resolves the range, then registers the handler and captures
        /// undo state. Because the range is resolved before the controller is obtained, a bad
        /// address fails before any subscription is made.
        /// </summary>
        public BeginUndoResult BeginUndo(RangeReferenceAddress captureRange, string displayName, BeginUndoOptions options = null)
        {
            try
            {
                if (captureRange == null)
                {
                    return new BeginUndoResult("captureRange cannot be null.");
                }
                if (string.IsNullOrEmpty(displayName))
                {
                    return new BeginUndoResult("displayName must be a non-empty string.");
                }
                var xlRange = GetRangeFromReferenceAddress(captureRange);
                
                var undoController = GetOrCreateUndoController();

                if (undoController == null)
                {
                    OfficeLogger.Error("BeginUndo: Failed to get IRedoUndoController.");
                    return new BeginUndoResult("Failed to get IRedoUndoController.");
                }
                // The handler is registered under "OfficeUndo" on every BeginUndo call, not only
                // the first.
                undoController.Subscribe("OfficeUndo", _undoHandler);

                // With CaptureFlags set, the flagged capture variant is used; a null options
                // object or a null flag value falls back to the plain capture.
                if (options != null && options.CaptureFlags.HasValue)
                {
                    undoController.CaptureGenericUndo2(xlRange, displayName, options.CaptureFlags.Value);
                }
                else
                {
                    undoController.CaptureGenericUndo(xlRange, displayName);
                }

                return new BeginUndoResult();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error in BeginUndo:", ex);
                return new BeginUndoResult(ex.Message);
            }
        }

        /// <summary>
        /// Works on the same cached controller as BeginUndo. It checks no state of its own, so a
        /// call without a prior BeginUndo still creates the controller and calls SetGenericUndo.
        /// </summary>
        public EndUndoResult EndUndo()
        {
            try
            {
                var undoController = GetOrCreateUndoController();
                if (undoController == null)
                {
                    OfficeLogger.Error("EndUndo: Failed to get IRedoUndoController.");
                    return new EndUndoResult("Failed to get IRedoUndoController.");
                }

                undoController.SetGenericUndo();
                return new EndUndoResult();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error in EndUndo:", ex);
                return new EndUndoResult(ex.Message);
            }
        }

        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.GetOpenWorkbooks"/>
        public ExcelWorkbookModel[] GetOpenWorkbooks()
        {
            var result = new List<ExcelWorkbookModel>();
            // Lists every workbook in the instance. Unlike most operations here, there is no busy
            // or edit-mode check.
            foreach (Workbook wb in _excelInteropApp.Workbooks)
            {
                var workbookModel = new ExcelWorkbookModel
                {
                    Name = wb.Name,
                    FullName = wb.FullName,
                    Path = wb.Path,
                    Saved = wb.Saved,
                    ReadOnly = wb.ReadOnly,
                    IsActive = _excelInteropApp.ActiveWorkbook == wb,
                    ExcelId = WorkbookHelper.GetOpenExcelId(wb),
                };
                result.Add(workbookModel);
            }

            return result.ToArray();
        }


        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.AddWorkbook"/>
        public void AddWorkbook()
        {
            var excelApp = new ExcelApplication(_excelInteropApp);
            // Only edit mode is checked here, not the busy state that ThrowIfBusyOrInEditMode also
            // covers.
            if (excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode to add workbook.");
            }

            //invokes our more thorough AddWorkbook
            var activeWorkbook = _excelInteropApp.ActiveWorkbook;
            // With an active workbook the safer add path receives it; with none, the plain
            // AddWorkbook is used.
            if (activeWorkbook != null)
            {
                excelApp.SafelyAddWorkbook(activeWorkbook);
            }
            else
            {
                excelApp.AddWorkbook();
            }
        }

        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.ActivateWorkbook"/>
        public ActivateWorkbookResult ActivateWorkbook(string workbookName)
        {
            try
            {
                // An unknown name or a failed activation becomes a false result carrying the
                // exception message.
                var workbook = GetTargetWorkbook(workbookName);
                workbook.Activate();
                return new ActivateWorkbookResult(true);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Workbook '{workbookName}' not found or cannot be activated.", ex);
                return new ActivateWorkbookResult(false, ex.Message);
            }
        }

        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.OpenWorkbook"/>
        public OpenWorkbookResult OpenWorkbook(string filePath, OpenWorkbookOptions options = null)
        {
            try
            {
                // This throw is caught by the outer handler, so a blank path returns a failed
                // result rather than propagating.
                if (string.IsNullOrWhiteSpace(filePath))
                {
                    throw new ExcelWorkbookNotFoundException($"filePath must be provided.");
                }

                var excelApp = new ExcelApplication(_excelInteropApp);
                ThrowIfBusyOrInEditMode(excelApp);

                // With null options, alerts stay on and UpdateLinks is 0.
                bool alerts = options?.DisplayAlerts ?? true;
                int updateLinks = options?.UpdateLinks ?? 0; // default: no external link updates

                // Temporarily apply display alert behavior
                bool originalAlerts = _excelInteropApp.DisplayAlerts;
                try
                {
                    // The finally block restores the original DisplayAlerts value whether the open
                    // succeeds, returns null or throws.
                    _excelInteropApp.DisplayAlerts = alerts;
                    var result = excelApp.OpenWorkbook(filePath, updateLinks);
                    // A null return from OpenWorkbook is treated as a failure even though no
                    // exception was raised.
                    if (result == null)
                    {
                        OfficeLogger.Error($"Workbook could not be opened.");
                        return OpenWorkbookResult.Failed($"Workbook could not be opened.");
                    }
                    return OpenWorkbookResult.Succeeded();
                }
                finally
                {
                    _excelInteropApp.DisplayAlerts = originalAlerts;
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error($"Error opening workbook:", ex);
                return OpenWorkbookResult.Failed(ex.Message);
            }
        }

        /// <inheritdoc cref="Interfaces.ISpreadsheetHandler.GetWorkbookConnections"/>
        public ExcelWorkbookConnection[] GetWorkbookConnections(string workbookName = null)
        {
            // With no name, the active workbook is used. A failed lookup by name is rethrown as
            // ExcelWorkbookNotFoundException, and nothing in this method catches it.
            var workbook = _excelInteropApp.ActiveWorkbook;
            if (!string.IsNullOrEmpty(workbookName))
            {
                try
                {
                    workbook = _excelInteropApp.Workbooks[workbookName];
                }
                catch (Exception ex)
                {
                    throw new ExcelWorkbookNotFoundException($"Workbook {workbookName} is not open or does not exist", ex);
                }
            }

            // Each connection is projected to its name, description and the ToString name of its
            // Type value.
            return workbook.Connections.Cast<WorkbookConnection>()
                .Select(conn => new ExcelWorkbookConnection
                {
                    Name = conn.Name,
                    Description = conn.Description,
                    Type = conn.Type.ToString()
                }).ToArray();
        }
    }
}
