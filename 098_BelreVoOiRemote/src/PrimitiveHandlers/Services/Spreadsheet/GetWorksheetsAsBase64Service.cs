using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet;
using Microsoft.Office.Interop.Excel;
using System;
using System.IO;
using System.IO.Abstractions;
using System.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Spreadsheet
{
    /// <inheritdoc />
    public class GetWorksheetsAsBase64Service : IGetWorksheetsAsBase64Service
    {
        private readonly Application _excelInteropApp;
        private readonly IFileSystem _fileSystem;

        public GetWorksheetsAsBase64Service(Application excelInteropApp, IFileSystem fileSystem)
        {
            _excelInteropApp = excelInteropApp ?? throw new ArgumentNullException(nameof(excelInteropApp));
            _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));
        }

        /// <inheritdoc />
        public string GetWorksheetsAsBase64(GetWorksheetsAsBase64Options options)
        {
            options = options ?? new GetWorksheetsAsBase64Options();

            // Captured before the copy is opened, because opening a workbook makes it active and
            // the user's workbook must be reactivated afterwards.
            var activeWorkbook = _excelInteropApp.ActiveWorkbook;
            var workbook = Utilities.Office.OiRemote.WorkbookHelper.GetTargetWorkbook(_excelInteropApp, options.WorkbookName);
            // Random name in the temp folder with the source's extension, e.g. "abc12.xyz.xlsm"
            // for a macro-enabled book, so SaveCopyAs and Open agree on the format.
            var filepath = _fileSystem.Path.Combine(_fileSystem.Path.GetTempPath(), _fileSystem.Path.GetRandomFileName() + GetFileFormatExtension(workbook));

            // Saved so the finally block can restore the user's settings whatever happens.
            bool original_DisplayAlerts = _excelInteropApp.DisplayAlerts;
            bool original_ScreenUpdating = _excelInteropApp.ScreenUpdating;

            Workbook copy = null;
            try
            {
                // Alerts off so that sheet deletion and saving do not raise confirmation prompts
                // that would block the call.
                _excelInteropApp.DisplayAlerts = false;
                _excelInteropApp.ScreenUpdating = false;

                // SaveCopyAs writes the file without changing the path or saved state of the
                // source workbook.
                SaveCopyAs(workbook, filepath);

                // if sheetNames are specified, we'll want to remove sheets they don't specify
                if (options.SheetNames != null && options.SheetNames.Count > 0)
                {
                    copy = OpenWorkbook(filepath);
                
                    ActivateWorkbook(activeWorkbook);

                    // in copy.Sheets, delete all sheets that we don't want
                    foreach (dynamic s in copy.Sheets.Cast<object>().Where(s => !options.SheetNames.Contains((string)((dynamic)s).Name)).ToList())
                    {
                        // Hidden sheets, worksheets or not, are made visible before deletion.
                        if (IsSheetVisible(s) != XlSheetVisibility.xlSheetVisible)
                        {
                            SetSheetVisible(s);
                        }
                        DeleteSheet(s);
                    }

                    SaveWorkbook(copy);
                    CloseWorkbook(copy);
                    // Null tells finally the copy is already closed.
                    copy = null; // Set to null to prevent from re-closing in finally
                }

                // With no SheetNames the whole saved copy is returned unchanged.
                return Convert.ToBase64String(_fileSystem.File.ReadAllBytes(filepath));
            }
            finally
            {
                _excelInteropApp.DisplayAlerts = original_DisplayAlerts;
                if (copy != null)
                {
                    CloseWorkbook(copy);
                }
                _excelInteropApp.ScreenUpdating = original_ScreenUpdating;

                // The temp file is removed on success and on failure, so no copy of the workbook
                // is left behind.
                if (_fileSystem.File.Exists(filepath))
                {
                    _fileSystem.File.Delete(filepath);
                }
            }
        }

        /// <summary>
        /// Save the workbook by making a copy of it to the path specified by the input
        /// </summary>
        /// <param name="workbook"> The workbook to be copied</param>
        /// <param name="path"> The path to the copied workbook </param>
        protected virtual void SaveCopyAs(Workbook workbook, string path)
        {
            workbook.SaveCopyAs(path);
        }
        /// <summary>
        /// Open the workbook at the pathway specified
        /// </summary>
        /// <param name="path"> The path to the workbook</param>
        /// <returns> The workbook at the specified path</returns>
        protected virtual Workbook OpenWorkbook(string path)
        {
            return _excelInteropApp.Workbooks.Open(path);
        }
        /// <summary>
        /// Activate the workbook
        /// </summary>
        /// <param name="workbook"> The workbook to be activated</param>
        protected virtual void ActivateWorkbook(Workbook workbook)
        {
            workbook.Activate();
        }
        /// <summary>
        /// Delete the sheet
        /// </summary>
        /// <param name="sheet"> The worksheet to be deleted</param>
        protected virtual void DeleteSheet(object sheet)
        {
            if (sheet is Worksheet worksheet) worksheet.Delete(); else ((dynamic)sheet).Delete();
        }
        /// <summary>
        /// Save the workbook
        /// </summary>
        /// <param name="workbook"> The workbook to be saved</param>
        protected virtual void SaveWorkbook(Workbook workbook)
        {
            workbook.Save();
        }
        /// <summary>
        /// Close the workbook
        /// </summary>
        /// <param name="workbook"> The workbook to be closed</param>
        protected virtual void CloseWorkbook(Workbook workbook)
        {
            // Save changes was set to false because the copy had been saved already previously
            workbook.Close(SaveChanges: false);
        }
        /// <summary>
        /// Get the visibility of a sheet
        /// </summary>
        /// <param name="sheet"> The sheet to be checked; a chart or other non-worksheet sheet through late binding</param>
        protected virtual XlSheetVisibility IsSheetVisible(object sheet)
        {
            return sheet is Worksheet worksheet ? worksheet.Visible : (XlSheetVisibility)((dynamic)sheet).Visible;
        }
        /// <summary>
        /// Set a sheet to be visible
        /// </summary>
        /// <param name="sheet"> The sheet to have its visibility set; a chart or other non-worksheet sheet through late binding</param>
        protected virtual void SetSheetVisible(object sheet)
        {
            if (sheet is Worksheet worksheet) worksheet.Visible = XlSheetVisibility.xlSheetVisible; else ((dynamic)sheet).Visible = XlSheetVisibility.xlSheetVisible;
        }
        /// <summary>
        /// Get the string that will serve as the file extension
        /// </summary>
        /// <param name="workbook"> The workbook to get the file format</param>
        /// <returns> The string representing the file extension</returns>
        protected virtual string GetFileFormatExtension(Workbook workbook)
        {
            // Get the file format of the original file and set the temporary filepath extension to match
            switch (workbook.FileFormat)
            {
                case XlFileFormat.xlOpenXMLWorkbook: // .xlsx
                    return ".xlsx";
                case XlFileFormat.xlOpenXMLWorkbookMacroEnabled: // .xlsm
                    return ".xlsm";
                case XlFileFormat.xlExcel8: // .xls
                    return ".xls";
                case XlFileFormat.xlCSV: // .csv
                    return ".csv";
                // Unlisted formats are saved under an .xlsx name; the bytes still follow
                // SaveCopyAs, which keeps the source format.
                default: // default to .xlsx because it has better compression
                    return ".xlsx";
            }
        }
    }
}
