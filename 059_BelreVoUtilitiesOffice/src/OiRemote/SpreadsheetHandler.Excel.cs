/*
 * Wraps a live Excel interop application to resolve range references and to change gridline
 * display and threaded comments for callers. Each public operation first checks that Excel is
 * neither in edit mode nor busy. It then resolves its target through the workbook and worksheet
 * helpers or GetRangeFromReferenceAddress. Failures are reported as a result object carrying the
 * exception message instead of being thrown. Operations that touch the display save
 * ScreenUpdating, and for gridlines also the active sheet and window, then restore them in finally
 * blocks so the user's view is put back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.WorkbookObjects;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;
using Application = Microsoft.Office.Interop.Excel.Application;
using Comment = BelreVo.Utilities.Office.OiRemote.Excel.Models.WorkbookObjects.Comment;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Class to provide spreadsheet handling methods that relate to an instance of Excel
    /// </summary>
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        /// <summary>
        /// Constructor for a <see cref="SpreadsheetHandler"/>
        /// </summary>
        /// <param name="excelApp">The Excel Application object</param>
        /// <param name="coiDirector">The CoiDirector instance</param>
        public SpreadsheetHandler(Application excelApp, ICoiDirectorInternal coiDirector)
        {
            // Both dependencies are required, so a null argument fails at construction rather than
            // on first use.
            _excelInteropApp = excelApp ?? throw new ArgumentNullException(nameof(excelApp));
            _coiDirector = coiDirector ?? throw new ArgumentNullException(nameof(coiDirector));
        }

        #region Helpers

        /// <summary>
        /// Get the target workbook - either the specified workbook or active workbook
        /// </summary>
        /// <param name="workbookName">Optional workbook name</param>
        /// <returns>The target workbook</returns>
        private Workbook GetTargetWorkbook(string workbookName)
        {
            return WorkbookHelper.GetTargetWorkbook(_excelInteropApp, workbookName);
        }

        /// <summary>
        /// Get the target worksheet - either the specified worksheet or active worksheet
        /// </summary>
        /// <param name="workbook">The workbook containing the worksheet</param>
        /// <param name="worksheetName">Optional worksheet name</param>
        /// <returns>The target worksheet</returns>
        private Worksheet GetTargetWorksheet(Workbook workbook, string worksheetName)
        {
            return WorkbookHelper.GetTargetWorksheet(workbook, worksheetName);
        }

        /// <summary>
        /// Turns a reference address into an interop Range. For "absolute", the address text is
        /// evaluated on a worksheet (the active one unless names are given), falling back to a
        /// workbook-level defined name. For "relative", the address is a marker cell and a block is
        /// grown around it by the Offset margins, clipped to the sheet. The ReferenceType
        /// comparison is exact and case-sensitive; anything else throws ArgumentException.
        /// </summary>
        internal Range GetRangeFromReferenceAddress(RangeReferenceAddress address)
        {
            // A null address object and an empty address string both end here.
            if (string.IsNullOrEmpty(address?.Address))
            {
                throw new ExcelRangeInvalidException("Address not provided");
            }

            var addressString = address.Address;
            Range range = null;

            if (address.ReferenceType == "absolute")
            {
                var workbook = _excelInteropApp.ActiveWorkbook;
                // Held as dynamic because the active sheet may be a worksheet or a chart; it is
                // replaced only when a worksheet name is supplied.
                dynamic sheet = _excelInteropApp.ActiveSheet;

                var parseSheetName = string.IsNullOrEmpty(address.WorksheetName);
                if (!string.IsNullOrEmpty(address.WorkbookName))
                {
                    // Naming another workbook requires a sheet name, because the fallback active
                    // sheet belongs to the active workbook, not the named one.
                    if (parseSheetName)
                    {
                        throw new ExcelRangeInvalidException("Missing worksheet name for a range in a non-active workbook");
                    }

                    try
                    {
                        // The Workbooks indexer throws for a workbook that is not open, and that
                        // failure is rewrapped as a not-found exception.
                        workbook = _excelInteropApp.Workbooks[address.WorkbookName];
                    }
                    catch (Exception ex)
                    {
                        throw new ExcelWorkbookNotFoundException($"Workbook {address.WorkbookName} is not open", ex);
                    }
                }
                else if (workbook == null)
                {
                    // A missing active workbook matters only when no workbook name is supplied.
                    throw new ExcelNoActiveWorkbookException("No active workbook found.");
                }

                if (!parseSheetName)
                {
                    // The lookup yields null for an absent name, and chart sheets are rejected
                    // because they have no cell ranges.
                    var sheetAsObject = workbook.Sheets.GetByNameOrDefault(address.WorksheetName);
                    if (sheetAsObject == null)
                    {
                        throw new ExcelSheetNotFoundException($"Sheet {address.WorksheetName} does not exist");
                    }
                    else if (sheetAsObject is Chart)
                    {
                        throw new ExcelSheetInvalidException($"Sheet {address.WorksheetName} is a Chart");
                    }

                    sheet = sheetAsObject as Worksheet;
                }
                try
                {
                    // Plain addresses such as "B2:C4" resolve here; text the sheet cannot parse
                    // falls through to the defined-name lookup.
                    range = sheet.Range[addressString];
                }
                catch
                {
                    // Failed to parse correctly - could be a named range in a local notation - but it could also be a named range with the full path prefix
                    try
                    {
                        // Treats the whole text as a name in the workbook's Names collection; if
                        // this also fails, the caller gets ExcelRangeInvalidException with the
                        // original text.
                        range = workbook.Names.Item(addressString, Type.Missing, Type.Missing).RefersToRange;
                    }
                    catch
                    {
                        throw new ExcelRangeInvalidException($"Invalid range: {addressString}");
                    }
                }
            }
            else if (address.ReferenceType == "relative")
            {
                var offset = address.Offset;
                if (offset == null)
                {
                    throw new ArgumentException("Offset not provided");
                }

                // The marker is resolved through Application.Range, so against the active sheet;
                // the workbook and worksheet names on the address are not used in this branch.
                Range marker = _excelInteropApp.Range[addressString];
                // Margins are clipped so the block never starts above row 1 or left of column 1.
                // Example: marker C5 (row 5, column 3), offset Top 10, Left 1, Bottom 2, Right 4
                // gives marginTop min(4,10)=4, marginLeft min(2,1)=1, height min(4+2+1,rows-5)=7,
                // width min(1+4+1,columns-3)=6, so the result is B1:G7.
                var marginTop = Math.Min(marker.Row - 1, offset.Top);
                var marginLeft = Math.Min(marker.Column - 1, offset.Left);
                var height = Math.Min(marginTop + offset.Bottom + 1, _excelInteropApp.Rows.Count - marker.Row);
                var width = Math.Min(marginLeft + offset.Right + 1, _excelInteropApp.Columns.Count - marker.Column);
                
                // Negative offsets can drive height or width below one, which Resize cannot
                // accept.
                if (height < 1 || width < 1)
                {
                    throw new InvalidOperationException("Invalid range");
                }

                // Offset first moves the top-left corner up and left by the clipped margins;
                // Resize then sizes the block from that new corner.
                range = marker.Offset[-marginTop, -marginLeft].Resize[height, width];
            }
            else
            {
                throw new ArgumentException("Invalid reference type");
            }
            
            return range;
        }

        /// <summary>
        /// Null names fall through to the helpers, which then use the active workbook and
        /// worksheet.
        /// </summary>
        private Worksheet GetWorksheetFromReferenceAddress(RangeReferenceAddress address)
        {
            var workbook = GetTargetWorkbook(address?.WorkbookName);
            return GetTargetWorksheet(workbook, address?.WorksheetName);
        }

        /// <summary>
        /// Throws an exception if Excel is busy or in edit mode.
        /// </summary>
        private static void ThrowIfBusyOrInEditMode(ExcelApplication excelApp)
        {
            // Edit mode is checked before busy, so Excel in both states reports the edit-mode
            // exception.
            if (excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode.");
            }

            if (excelApp.AppIsBusy)
            {
                throw new ExcelAppIsBusyException("Excel application must not be busy.");
            }
        }
        #endregion
        #region worksheetOps

        /// <summary>
        /// Gridline display belongs to a window, so the target sheet is activated to make its
        /// window active, the flag is set there, and the previous activation state is restored.
        /// Returns a false result with the message on any failure.
        /// </summary>
        public SimpleSuccessResponse SetGridlinesDisplay(bool display, GridlinesOptions options = null)
        {
            try
            {
                var excelApp = new ExcelApplication(_excelInteropApp);
                ThrowIfBusyOrInEditMode(excelApp);

                var workbook = GetTargetWorkbook(options?.WorkbookName);
                var worksheet = GetTargetWorksheet(workbook, options?.WorksheetName);

                // Captured before activation: the application's active window and sheet, and the
                // target workbook's own active sheet, which differs from the application's when
                // the target workbook is not in front.
                var originalWindow = _excelInteropApp.ActiveWindow;
                object originalWorksheet = _excelInteropApp.ActiveSheet;
                object originalWorkbookActiveSheet = workbook.ActiveSheet;
                var originalScreenUpdating = _excelInteropApp.ScreenUpdating;

                try
                {
                    // Disable screen updates to prevent flickering
                    _excelInteropApp.ScreenUpdating = false;

                    // Activate the target worksheet
                    worksheet.Activate();
                    // Confirms activation actually moved to the target before a window's setting
                    // is changed.
                    if (excelApp.ActiveSheet != worksheet)
                    {
                        throw new InvalidOperationException("Failed to activate the target worksheet.");
                    }

                    // Activate the window and get it
                    var window = _excelInteropApp.ActiveWindow;
                    if (window == null)
                    {
                        throw new InvalidOperationException("Failed to get the active window after activating the workbook.");
                    }

                    // Set gridlines display
                    window.DisplayGridlines = display;

                    // The finally block still runs after this return value is produced, restoring
                    // the view before the caller receives it.
                    return new SimpleSuccessResponse(true);
                }
                finally
                {
                    // Restore the original active worksheet and window
                    try
                    {
                        // The target workbook's previous sheet is reactivated first to restore its
                        // selected tab; the application's previous sheet is reactivated afterwards
                        // so its workbook ends up in front.
                        if (originalWorkbookActiveSheet != worksheet)
                        {
                            ((dynamic)originalWorkbookActiveSheet).Activate();
                        }
                        if (originalWorksheet != originalWorkbookActiveSheet)
                        {
                            ((dynamic)originalWorksheet).Activate();
                        }

                        if (originalWindow != null && _excelInteropApp.ActiveWindow != originalWindow)
                        {
                            originalWindow.Activate();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Restoration errors are only logged, so they never replace the result
                        // already being returned.
                        OfficeLogger.Error("Error restoring active sheet and window:", ex);
                    }

                    // Kept outside the inner try so screen updating is reset even when
                    // reactivation throws.
                    _excelInteropApp.ScreenUpdating = originalScreenUpdating;
                }
            }
            catch (Exception ex)
            {
                // Also catches the busy and edit-mode exceptions, turning them into a failure
                // result.
                OfficeLogger.Error("Error setting gridlines display:", ex);
                return new SimpleSuccessResponse(false, ex.Message);
            }
        }

        #endregion

        #region CommentOps

        // https://learn.microsoft.com/en-us/office/vba/api/excel.range.commentthreaded
        public SetCommentResult SetComment(RangeReferenceAddress addr, SetCommentOptions options)
        {
            if (addr == null)
            {
                return new SetCommentResult("Reference Address cannot be null.");
            }

            if (options == null)
            {
                return new SetCommentResult("Options cannot be null.");
            }

            if (string.IsNullOrWhiteSpace(options.Text))
            {
                return new SetCommentResult("Comment text cannot be null or empty.");
            }

            try
            {
                var excelApp = new ExcelApplication(_excelInteropApp);
                ThrowIfBusyOrInEditMode(excelApp);

                var range = GetRangeFromReferenceAddress(addr);
                // Count is the number of cells, so any multi-cell address is rejected here.
                if (range.Count != 1)
                {
                    throw new ExcelRangeInvalidException($"Cell reference '{addr.Address}' must refer to a single cell.");
                }

                dynamic cell = range;
                // CommentThreaded is null when the cell has no threaded comment.
                dynamic existingComment = cell.CommentThreaded;
                if (existingComment != null)
                {
                    if (options.ReplaceExisting)
                    {
                        existingComment.Delete();
                    }
                    else
                    {
                        return new SetCommentResult("A threaded comment already exists on this cell. Use replaceExisting: true to replace it.");
                    }
                }

                // Added after any deletion, so a replaced cell ends with exactly the new comment.
                cell.AddCommentThreaded(options.Text);

                return new SetCommentResult();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error adding comment:", ex);
                return new SetCommentResult(ex.Message);
            }
        }

        /// <summary>
        /// Removes the threaded comment from every cell in the resolved range; cells without one
        /// are skipped, so a range with no comments still succeeds.
        /// </summary>
        public DeleteCommentResult DeleteComment(RangeReferenceAddress addr)
        {
            if (addr == null)
            {
                return new DeleteCommentResult("Address cannot be null.");
            }

            try
            {
                var excelApp = new ExcelApplication(_excelInteropApp);
                ThrowIfBusyOrInEditMode(excelApp);

                var range = GetRangeFromReferenceAddress(addr);
                var originalScreenUpdating = _excelInteropApp.ScreenUpdating;

                // Screen updating is switched off and back on only if it was on; when it started
                // off it is left untouched.
                if (originalScreenUpdating)
                {
                    _excelInteropApp.ScreenUpdating = false;
                }

                try
                {
                    foreach (dynamic cell in range.Cells)
                    {
                        dynamic comment = cell.CommentThreaded;
                        if (comment != null)
                        {
                            comment.Delete();
                        }
                    }
                }
                finally
                {
                    if (originalScreenUpdating)
                    {
                        _excelInteropApp.ScreenUpdating = true;
                    }
                }

                return new DeleteCommentResult();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error deleting comment:", ex);
                return new DeleteCommentResult(ex.Message);
            }
        }

        /// <summary>
        /// Builds one Comment model per cell that carries a threaded comment; cells without one add
        /// nothing, so a successful result can hold an empty list.
        /// </summary>
        public GetCommentResult GetComment(RangeReferenceAddress addr)
        {
            if (addr == null)
            {
                return new GetCommentResult(false, "Options cannot be null.");
            }

            try
            {
                var excelApp = new ExcelApplication(_excelInteropApp);
                ThrowIfBusyOrInEditMode(excelApp);

                var range = GetRangeFromReferenceAddress(addr);

                var comments = new List<Comment>();
                foreach (dynamic cell in range.Cells)
                {
                    dynamic comment = cell.CommentThreaded;
                    if (comment != null)
                    {
                        // The logged address is that of the whole resolved range, not of the
                        // individual cell.
                        var address = range.Address[Type.Missing, Type.Missing, XlReferenceStyle.xlA1];
                        comments.Add(new Comment(cell));
                        OfficeLogger.Debug($"Retrieved comment on cell {address}.");
                    }
                    else
                    {
                        var address = range.Address[Type.Missing, Type.Missing, XlReferenceStyle.xlA1];
                        OfficeLogger.Debug($"No comment found on cell {address}.");
                    }
                }

                return new GetCommentResult(comments);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error getting comment:", ex);
                // Any exception, including busy or edit mode, becomes a false result carrying its
                // message.
                return new GetCommentResult(false, ex.Message);
            }
        }
        #endregion
    }
}
