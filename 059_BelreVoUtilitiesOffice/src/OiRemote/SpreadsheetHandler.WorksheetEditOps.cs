using System;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    public partial class SpreadsheetHandler
    {
        /// <summary>
        /// Creates a copy of the specified worksheet. If no sheet name is specified, the active sheet is copied.
        /// </summary>
        /// <param name="sheetName">Name of the sheet to copy (or null to indicate the active sheet)</param>
        /// <param name="location">Location of new worksheet; default is after the existing specified worksheet</param>
        /// <returns>CopyWorksheetResult object</returns>
        public CopyWorksheetResult CopyWorksheet(string sheetName = null, WorksheetLocation location = WorksheetLocation.After)
        {
            try
            {
                // This method checks the active workbook directly and does not run the
                // busy/edit-mode check that the other operations do.
                if (_excelInteropApp.ActiveWorkbook == null)
                {
                    return new CopyWorksheetResult("Could not copy worksheet because there is no active workbook.");
                }

                Worksheet worksheet;

                if (string.IsNullOrEmpty(sheetName))
                {
                    // ActiveSheet can be a chart sheet or null; the pattern match rejects both, so
                    // only a worksheet is copied.
                    if (!(_excelInteropApp.ActiveWorkbook.ActiveSheet is Worksheet activeSheet))
                    {
                        return new CopyWorksheetResult("Could not copy worksheet because there is no active worksheet.");
                    }

                    worksheet = activeSheet;
                }
                else
                {
                    // Returns null rather than throwing when no sheet has that name, which the
                    // next check turns into a failure result.
                    object worksheetByName = _excelInteropApp.ActiveWorkbook.Sheets.GetByNameOrDefault(sheetName);
                    if (worksheetByName == null)
                    {
                        return new CopyWorksheetResult($"Sheet '{sheetName}' does not exist in the active workbook.");
                    }
                    // Sheets holds both worksheets and chart sheets; this check keeps the cast
                    // below from failing on a chart.
                    if (worksheetByName is Chart)
                    {
                        return new CopyWorksheetResult($"Sheet '{sheetName}' is a chart sheet and cannot be copied.");
                    }

                    worksheet = (Worksheet)worksheetByName;
                }


                if (location == WorksheetLocation.Before)
                {
                    // Copy(Before) with the sheet itself places the new copy directly in front of
                    // the original.
                    worksheet.Copy(worksheet);
                }
                else
                {
                    // Interop needs Type.Missing to skip the Before argument positionally, so that
                    // the sheet lands in the After slot.
                    object missing = Type.Missing;
                    object after = worksheet;
                    // Places the copy directly after the original.
                    worksheet.Copy(missing, after);
                }

                return new CopyWorksheetResult();
            }
            catch (Exception ex)
            {
                // Failures here are returned without being logged, unlike the other operations in
                // this class.
                return new CopyWorksheetResult($"Unable to copy worksheet: {ex.Message}");
            }
        }

        /// <summary>
        /// Activates the specified worksheet, making it the active worksheet in the workbook.
        /// </summary>
        /// <param name="worksheetName">Name of the worksheet to activate</param>
        /// <param name="options">Options controlling which workbook to target (null = ActiveWorkbook)</param>
        /// <returns>ActivateWorksheetResult indicating success or failure</returns>
        public ActivateWorksheetResult ActivateWorksheet(string worksheetName, ActivateWorksheetOptions options = null)
        {
            try
            {
                // Refuses to act while Excel is busy or a cell is being edited, since interop
                // calls can fail in that state; the exception becomes a failure result.
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                // GetTargetWorkbook with a null name targets the active workbook, as the options
                // doc describes.
                var sheet = WorkbookHelper.GetTargetSheet(
                    GetTargetWorkbook(options?.WorkbookName), worksheetName);

                sheet.Activate();
                return new ActivateWorksheetResult(true);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error activating worksheet", ex);
                return new ActivateWorksheetResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Renames the specified worksheet.
        /// </summary>
        /// <param name="currentWorksheetName">Current name of the worksheet</param>
        /// <param name="newWorksheetName">New name to assign to the worksheet</param>
        /// <param name="options">Options controlling which workbook to target (null = ActiveWorkbook)</param>
        /// <returns>RenameWorksheetResult indicating success or failure</returns>
        public RenameWorksheetResult RenameWorksheet(string currentWorksheetName, string newWorksheetName, RenameWorksheetOptions options = null)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var sheet = WorkbookHelper.GetTargetSheet(
                    GetTargetWorkbook(options?.WorkbookName), currentWorksheetName);

                // Excel rejects names that are invalid or already used in the workbook; that error
                // reaches the caller as the result message.
                sheet.Name = newWorksheetName;
                return new RenameWorksheetResult(true);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error renaming worksheet", ex);
                return new RenameWorksheetResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Deletes the specified worksheet from the workbook.
        /// </summary>
        /// <param name="worksheetName">Name of the worksheet to delete</param>
        /// <param name="options">Options controlling which workbook to target and alert behavior (null = ActiveWorkbook, alerts suppressed)</param>
        /// <returns>DeleteWorksheetResult indicating success or failure</returns>
        public DeleteWorksheetResult DeleteWorksheet(string worksheetName, DeleteWorksheetOptions options = null)
        {
            // Build the wrapper once so DisplayAlerts is read, set and restored on the same
            // object, and so the busy/edit-mode check uses it too.
            var excelApp = new ExcelApplication(_excelInteropApp);
            // Captured before the override so the finally block can put the user's setting back
            // whether the delete succeeds, fails or throws.
            var originalDisplayAlerts = excelApp.DisplayAlerts;
            // Alerts default to off when no options or no DisplayAlerts value is given, because
            // Excel's delete confirmation would otherwise wait for a click from someone at the
            // desktop.
            excelApp.DisplayAlerts = options?.DisplayAlerts ?? false;

            try
            {
                ThrowIfBusyOrInEditMode(excelApp);

                var sheet = WorkbookHelper.GetTargetSheet(
                    GetTargetWorkbook(options?.WorkbookName), worksheetName);

                sheet.Delete();
                return new DeleteWorksheetResult(true);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error deleting worksheet", ex);
                return new DeleteWorksheetResult(false, ex.Message);
            }
            finally
            {
                // Runs on every exit path, including the early throw from the busy/edit-mode
                // check, so the application never stays with the overridden alert setting.
                excelApp.DisplayAlerts = originalDisplayAlerts;
            }
        }

        /// <summary>
        /// Sets the visibility of the specified (or active) worksheet.
        /// </summary>
        /// <param name="visibility">Visible, Hidden, or VeryHidden</param>
        /// <param name="worksheetName">Name of the worksheet to modify (null = active worksheet)</param>
        /// <param name="options">Options controlling which workbook to target (null = ActiveWorkbook)</param>
        /// <returns>SetWorksheetVisibilityResult indicating success or failure</returns>
        public SetWorksheetVisibilityResult SetWorksheetVisibility(
            WorksheetVisibility visibility,
            string worksheetName = null,
            SetWorksheetVisibilityOptions options = null)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                // A null worksheetName is passed through, and the doc comment treats it as the
                // active sheet.
                var sheet = WorkbookHelper.GetTargetSheet(
                    GetTargetWorkbook(options?.WorkbookName), worksheetName);

                XlSheetVisibility xlVisibility;
                switch (visibility)
                {
                    case WorksheetVisibility.Visible:
                        xlVisibility = XlSheetVisibility.xlSheetVisible;
                        break;
                    case WorksheetVisibility.Hidden:
                        xlVisibility = XlSheetVisibility.xlSheetHidden;
                        break;
                    case WorksheetVisibility.VeryHidden:
                        xlVisibility = XlSheetVisibility.xlSheetVeryHidden;
                        break;
                    default:
                        // Guards against enum values cast from integers outside the three named
                        // members; the catch turns this into a failure result.
                        throw new ArgumentException($"Unsupported visibility value: {visibility}", nameof(visibility));
                }

                // VeryHidden sheets cannot be shown again from Excel's Unhide dialog, only through
                // code such as this method with Visible.
                sheet.Visible = xlVisibility;
                return new SetWorksheetVisibilityResult(true);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error setting worksheet visibility", ex);
                return new SetWorksheetVisibilityResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Protects the specified worksheet (or the active sheet), optionally setting a password.
        /// </summary>
        /// <param name="options">Options controlling workbook, sheet, and password. Defaults to active sheet with no password.</param>
        /// <returns>ProtectSheetResult indicating success or failure</returns>
        public ProtectSheetResult ProtectSheet(ProtectSheetOptions options = null)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var sheet = WorkbookHelper.GetTargetSheet(
                    GetTargetWorkbook(options?.WorkbookName), options?.SheetName);

                // Type.Missing omits the password argument, so the sheet is protected without one;
                // a supplied password is passed as is.
                object password = options?.Password ?? Type.Missing;
                sheet.Protect(password);
                return new ProtectSheetResult(true);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error protecting sheet", ex);
                return new ProtectSheetResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Unprotects the specified worksheet (or the active sheet), optionally using a password.
        /// </summary>
        /// <param name="options">Options controlling workbook, sheet, and password. Defaults to active sheet with no password.</param>
        /// <returns>UnprotectSheetResult indicating success or failure</returns>
        public UnprotectSheetResult UnprotectSheet(UnprotectSheetOptions options = null)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var sheet = WorkbookHelper.GetTargetSheet(
                    GetTargetWorkbook(options?.WorkbookName), options?.SheetName);

                // Without a password Type.Missing is sent, which is enough for a sheet protected
                // without one.
                object password = options?.Password ?? Type.Missing;
                sheet.Unprotect(password);
                return new UnprotectSheetResult(true);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error unprotecting sheet", ex);
                return new UnprotectSheetResult(false, ex.Message);
            }
        }
    }
}
