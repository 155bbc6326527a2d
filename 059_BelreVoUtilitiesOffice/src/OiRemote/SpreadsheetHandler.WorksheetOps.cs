/*
 * Reads and changes the sheets of workbooks open in the running Excel instance held in
 * _excelInteropApp. AddWorksheet picks the target workbook, works out a before or after anchor for
 * the new sheet, adds it, and then renames it and either restores the earlier selection or
 * activates the new sheet. GetWorkbookSheets and GetActiveWorkbookSheetsInfo walk workbook.Sheets
 * and turn each worksheet or chart sheet into a record with a zero-based index, filling in only
 * the properties the caller asked for. GetWorkbookSheets hands each sheet to one of the two
 * GetSheet overloads, and once the list is complete it can mark the sheets that are referenced.
 * GetFormattingHiddenReason separately decides whether a non-empty cell's value is hidden by its
 * formatting.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using AddWorksheetOptions = BelreVo.Utilities.Office.OiRemote.Excel.Models.AddWorksheetOptions;
using Microsoft.Office.Interop.Excel;
using System.Linq;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Handler for communication with Excel
    /// </summary>
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        /// <summary>
        /// Returns null for an empty cell or a cell whose value is visible. Returns "formatting"
        /// when the cell holds a value but its displayed text is empty, for example when the number
        /// format suppresses display. Returns "fontColor" when the font colour equals the fill
        /// colour.
        /// </summary>
        private static string GetFormattingHiddenReason(Microsoft.Office.Interop.Excel.Range cell)
        {

            if (cell.Value2 == null || (cell.Value2 is string && string.IsNullOrEmpty(cell.Value2)))
            {
                return null;
            }

            if (string.IsNullOrEmpty(cell.Text?.ToString()))
            {
                return "formatting";
            }

            var fontColor = (int)(double)cell.Font.Color;
            // A cell with no fill colour index is compared as the fixed value 16777215, so a font
            // of that colour counts as matching an unfilled cell.
            var interiorColor = (int)(double)cell.Interior.ColorIndex == -4142 ? 16777215 : (int)(double)cell.Interior.Color;

            return fontColor == interiorColor ? "fontColor" : null;
        }

        /// <summary>
        /// Add a worksheet to the workbook
        /// </summary>
        /// <param name="options">Add worksheet options</param>
        public void AddWorksheet(AddWorksheetOptions options = null)
        {
            // The edit-mode check runs before anything else, so a cell that is being edited blocks
            // the insert and nothing changes.
            var app = new ExcelApplication(this._excelInteropApp);
            if (app.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode to insert worksheets.");
            }

            var workbook = this.GetTargetWorkbook(options?.WorkbookName);
            // The selection is captured before Add because adding a sheet can move the selection,
            // and the SelectWorksheet == false branch needs the old range to restore it.
            dynamic selectedRange = app.Selection;

            // Check for existing sheet with the specified name
            if (!string.IsNullOrEmpty(options?.WorksheetName) && workbook.Sheets.GetByNameOrDefault(options.WorksheetName) != null)
            {
                throw new ExcelSheetNotFoundException($"Sheet {options.WorksheetName} already exists.");
            }

            // Type.Missing leaves the matching Add argument unset, and at most one of before or
            // after gets a real sheet.
            object before = Type.Missing, after = Type.Missing;
            int count = workbook.Sheets.Count;

            // Index is the zero-based position the new sheet should take. With 3 sheets, index 1
            // anchors before Sheets[2], so the new sheet becomes second. Index 3 anchors after
            // Sheets[3], so it becomes last. Index 0 anchors before Sheets[1].
            if (options?.Index != null)
            {
                int index = options.Index.Value;

                if (index < 0 || index > count)
                {
                    throw new InvalidOperationException($"Invalid sheet index: {index}. Must be between 0 and {count}.");
                }

                // Index uses 1-based indexing in Excel
                if (index < count)
                {
                    before = workbook.Sheets[index + 1];
                }
                else
                {
                    after = workbook.Sheets[count];
                }
            }
            else if (workbook.ActiveSheet != null)
            {
                after = workbook.ActiveSheet;
            }

            Microsoft.Office.Interop.Excel.Worksheet ws = workbook.Worksheets.Add(before, after);

            // The rename happens after Add, relying on the duplicate check made earlier.
            if (!string.IsNullOrEmpty(options?.WorksheetName))
            {
                ws.Name = options.WorksheetName;
            }

            // When options is null or SelectWorksheet is null, neither branch runs and the
            // selection is left as Excel leaves it after Add. False puts back the captured range;
            // true activates the workbook first and then the new sheet.
            if (options?.SelectWorksheet == false && selectedRange != null)
            {
                app.SelectRange(selectedRange);
            }
            else if (options?.SelectWorksheet == true)
            {
                workbook.Activate();
                ws.Activate();
            }
        }

        /// <summary>
        /// Returns Sheet class instances for the specified workbook
        /// </summary>
        /// <param name="workbookName">Optional: The name of the workbook to query.</param>
        /// <param name="options">Sheet and Workbook information retrieval options.</param>
        /// <exception cref="ExcelWorkbookNotFoundException">If a workbook named <paramref name="workbookName"/> is not currently opened in Excel.</exception>
        public List<Sheet> GetWorkbookSheets(string workbookName, SheetOptions options = null)
        {
            // The active workbook is the default. A non-empty workbookName overrides it, and a
            // failed lookup is rethrown as ExcelWorkbookNotFoundException with the original error
            // as the inner exception.
            Microsoft.Office.Interop.Excel.Workbook workbook = _excelInteropApp.ActiveWorkbook;

            if (!string.IsNullOrEmpty(workbookName))
            {
                try
                {
                    workbook = _excelInteropApp.Workbooks[workbookName];
                }
                catch (Exception e)
                {
                    throw new ExcelWorkbookNotFoundException($"Workbook {workbookName} is not open or does not exist", e);
                }
            }
            else if (workbook == null)
            {
                throw new ExcelNoActiveWorkbookException("No active workbook found.");
            }

            var sheets = new List<Sheet>();

            // An error on one sheet, including the InvalidOperationException from GetSheet, is
            // logged and that sheet is left out, so the remaining sheets are still returned.
            foreach (var sheetObj in workbook.Sheets)
            {
                try
                {
                    Sheet sheet;

                    if (sheetObj is Microsoft.Office.Interop.Excel.Worksheet worksheet)
                    {
                        sheet = GetSheet(worksheet, options);
                    }
                    else if (sheetObj is Microsoft.Office.Interop.Excel.Chart chart)
                    {
                        sheet = GetSheet(chart, options);
                    }
                    else
                    {
                        // Sheet objects that are neither worksheets nor charts are logged with
                        // their COM type name and skipped.
                        string type = Microsoft.VisualBasic.Information.TypeName(sheetObj);
                        Log.Info($"Skipping unsupported sheet {((dynamic)sheetObj).Name} of type {type}");
                        continue;
                    }

                    sheets.Add(sheet);
                }
                catch (Exception ex)
                {
                    Log.Error("Unable to process sheet: " + ex.Message);
                }
            }

            // FindReferencedSheets runs only after the loop, because it receives the complete list
            // of gathered sheets.
            if (options?.ParsedProperties.Contains(SheetProperties.IsReferenced) == true)
            {
                this.FindReferencedSheets(workbook, sheets);
            }

            return sheets;
        }

        /// <inheritdoc cref="ISpreadsheetHandler.GetActiveWorkbookSheetsInfo"/>
        public List<SheetInfo> GetActiveWorkbookSheetsInfo(SheetInfoOptions options = null)
        {
            // This method reads only the active workbook. It never looks up a workbook by name.
            var workbook = _excelInteropApp.ActiveWorkbook ?? throw new ExcelNoActiveWorkbookException("No active workbook found.");
            var properties = new HashSet<SheetInfoProperties>();
            // A null options or null Properties gives an empty set, so only Index, Name and
            // SheetType are filled in.
            foreach (var name in options?.Properties ?? new string[0])
            {
                // Names that match no property are passed over, as SheetOptions does.
                if (Enum.TryParse<SheetInfoProperties>(name, true, out var property))
                {
                    properties.Add(property);
                }
            }

            var infos = new List<SheetInfo>();
            foreach (dynamic sheet in workbook.Sheets)
            {
                // Any sheet that is not a Worksheet is reported as xlChart.
                bool isWorksheet = sheet is Microsoft.Office.Interop.Excel.Worksheet;
                var info = new SheetInfo
                {
                    Index = (int)sheet.Index - 1,
                    Name = (string)sheet.Name,
                    SheetType = isWorksheet ? XlSheetType.xlWorksheet : XlSheetType.xlChart,
                };
                if (isWorksheet && properties.Contains(SheetInfoProperties.UsedRange))
                {
                    // The address is in A1 style with Excel's default absolute references, for
                    // example "$A$1:$D$10".
                    info.UsedRange = ((Microsoft.Office.Interop.Excel.Worksheet)sheet).UsedRange.Address[
                        Type.Missing, Type.Missing, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1, Type.Missing, Type.Missing];
                }
                if (properties.Contains(SheetInfoProperties.IsVisible))
                {
                    // Only xlSheetVisible yields true; a hidden or very hidden sheet yields false.
                    info.IsVisible = (int)sheet.Visible == (int)XlSheetVisibility.xlSheetVisible;
                }
                if (properties.Contains(SheetInfoProperties.IsProtected))
                {
                    info.IsProtected = (bool)sheet.ProtectContents;
                }
                infos.Add(info);
            }

            return infos;
        }

        /// <summary>
        /// Gathers worksheet metadata
        /// </summary>
        /// <param name="worksheet">The Excel worksheet.</param>
        /// <param name="options">Sheet and Workbook information retrieval options.</param>
        /// <returns>The metadata of the worksheet</returns>
        private Sheet GetSheet(Microsoft.Office.Interop.Excel.Worksheet worksheet, SheetOptions options = null)
        {
            // Any failure while reading the worksheet is rethrown as InvalidOperationException,
            // which GetWorkbookSheets catches and logs per sheet.
            try
            {
                var sheet = new Sheet
                {
                    Index = worksheet.Index - 1,
                    Name = worksheet.Name,
                    SheetType = XlSheetType.xlWorksheet,
                };

                // Only the requested properties are read from Excel. Values without a case in the
                // switch are ignored, and unrequested fields keep their defaults.
                if (options?.ParsedProperties != null && options.ParsedProperties.Any())
                {
                    foreach (var prop in options.ParsedProperties)
                    {
                        switch (prop)
                        {
                            case SheetProperties.UsedRange:
                                sheet.UsedRange = worksheet.UsedRange.Address[
                                    Type.Missing,
                                    Type.Missing,
                                    Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1,
                                    Type.Missing,
                                    Type.Missing];
                                break;
                            case SheetProperties.Visibility:
                                // Visibility holds the enum member name produced by ToString, for
                                // example "xlSheetVisible", not a number.
                                sheet.Visibility = worksheet.Visible.ToString();
                                break;
                            case SheetProperties.IsProtected:
                                sheet.IsProtected = worksheet.ProtectContents;
                                break;
                        }
                    }
                }


                return sheet;
            }
            catch (Exception e)
            {
                throw new InvalidOperationException($"Unable to retrieve worksheet info: {e.Message}", e);
            }
        }

        /// <summary>
        /// Gathers chart metadata
        /// </summary>
        /// <param name="chartSheet">The Excel chart.</param>
        /// <param name="options">Sheet and Workbook information retrieval options.</param>
        /// <returns>The metadata of the chart</returns>
        private Sheet GetSheet(Microsoft.Office.Interop.Excel.Chart chartSheet, SheetOptions options = null)
        {
            try
            {
                // Index is converted to zero-based in the same way as for worksheets, so chart
                // sheets and worksheets share one numbering.
                var sheet = new Sheet
                {
                    Index = chartSheet.Index - 1,
                    Name = chartSheet.Name,
                    SheetType = XlSheetType.xlChart,
                };

                // A chart sheet has no used range, so only Visibility and IsProtected can be
                // filled in here.
                if (options?.ParsedProperties != null && options.ParsedProperties.Any())
                {
                    foreach (var prop in options.ParsedProperties)
                    {
                        switch (prop)
                        {
                            case SheetProperties.Visibility:
                                sheet.Visibility = chartSheet.Visible.ToString();
                                break;
                            case SheetProperties.UsedRange:
                                // Does not apply to chartsheets
                                break;
                            case SheetProperties.IsProtected:
                                sheet.IsProtected = chartSheet.ProtectContents;
                                break;
                        }
                    }
                }

                return sheet;
            }
            catch (Exception e)
            {
                // This matches the worksheet overload, so the caller handles a failing chart the
                // same way as a failing worksheet.
                throw new InvalidOperationException($"Unable to retrieve chart info: {e.Message}", e);
            }
        }
    }
}
