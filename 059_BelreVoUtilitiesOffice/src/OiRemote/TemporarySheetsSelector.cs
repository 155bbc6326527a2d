/*
 * Groups a set of sheets in the active window, runs a caller's action, then regroups the sheets
 * that were selected before. It checks edit mode and the active workbook and records the names of
 * the currently selected sheets. It also verifies that every requested name exists, so an unknown
 * name fails before the selection changes. The original grouping is restored in a finally block
 * even if the action throws.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    public class TemporarySheetsSelector : ITemporarySheetsSelector
    {
        private readonly IExcelApplicationWrapper _excelApp;

        /// <summary>
        /// Creates a <see cref="TemporarySheetsSelector"/> instance with the passed <see cref="BelreVo.Utilities.Office.Excel.ExcelApplication"/>
        /// used to select sheets temporarily.
        /// </summary>
        /// <param name="excelApp"></param>
        public TemporarySheetsSelector(IExcelApplicationWrapper excelApp)
        {
            _excelApp = excelApp;
        }

        /// <inheritdoc />
        public void SelectSheetsByName(IEnumerable<string> sheetNames, Action action)
        {
            // An empty list is not rejected here: it passes the lookup and goes on to
            // SelectSheetsByName, which the wrapper interface documents as selecting all sheets in
            // that case.
            if (sheetNames == null) throw new ArgumentNullException(nameof(sheetNames));

            if (_excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode to select sheets.");
            }

            if (_excelApp.ActiveWorkbook == null) 
            { 
                throw new ExcelNoActiveWorkbookException("Could not select sheets because there is no active workbook."); 
            }

            var sheetNamesToTemporarilySelect = sheetNames.ToList();
            // Items in Sheets may be worksheets or chart sheets, so Name is read late-bound and
            // cast to string.
            var sheetNamesOriginallySelected = _excelApp.SelectedSheetsInActiveWindow
                                                 .Cast<dynamic>().Select(availableSheet => (string)availableSheet.Name).ToList();

            // The lookup happens before any selection change. For ["Data", "Nope"] with no sheet
            // named Nope, ExcelSheetNotFoundException reports 'Nope' and Excel's grouping is left
            // untouched.
            string missingSheet = FirstMissingSheetOrNull(_excelApp.ActiveWorkbook.Sheets, sheetNamesToTemporarilySelect);
            if (missingSheet != null)
            {
                throw new ExcelSheetNotFoundException($"Sheet '{missingSheet}' was not found in the active workbook.");
            }

            _excelApp.SelectSheetsByName(sheetNamesToTemporarilySelect);

            try
            {
                action();
            }
            finally
            {
                _excelApp.SelectSheetsByName(sheetNamesOriginallySelected);
            }
        }
        
        /// <summary>
        /// Returns the first name for which GetByNameOrDefault yields null, or null when every name
        /// is found, which includes an empty list.
        /// </summary>
        private static string FirstMissingSheetOrNull(Sheets availableSheets, IEnumerable<string> sheetNames)
        {
            return sheetNames.FirstOrDefault(sheetName => availableSheets.GetByNameOrDefault(sheetName) == null);
        }
    }
}
