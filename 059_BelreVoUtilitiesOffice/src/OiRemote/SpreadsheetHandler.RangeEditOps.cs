using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;
using Application = Microsoft.Office.Interop.Excel.Application;
using DataObject = System.Windows.Forms.DataObject;
using Range = Microsoft.Office.Interop.Excel.Range;
using SortOrder = BelreVo.Utilities.Office.OiRemote.Excel.Models.SortOrder;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Spreadsheet handling for range sort, select, insert, delete, snapshot, get CSV, and search using the Excel object model.
    /// </summary>
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        /// <summary>
        /// Sorts a range by one to three keys with configurable orientation, method, and additional options.
        /// </summary>
        /// <param name="range">Range to sort.</param>
        /// <param name="sortKeys">Sort keys (1 to 3) where index 0 is primary, 1 is secondary, and 2 is tertiary.</param>
        /// <param name="options">Optional sort orientation, method, header, and case handling.</param>
        public SortRangeResult SortRange(RangeReferenceAddress range, SortRangeKey[] sortKeys, SortRangeOptions options = null)
        {
            try
            {
                // A null or empty key list and more than three keys are rejected before Excel is
                // touched, because Range.Sort takes at most three key slots. The catch block turns
                // these into a failed result rather than a thrown exception.
                if (sortKeys == null || sortKeys.Length == 0)
                {
                    throw new ArgumentException("At least one sort key must be provided.", nameof(sortKeys));
                }

                if (sortKeys.Length > 3)
                {
                    throw new ArgumentException("A maximum of 3 sort keys are supported.", nameof(sortKeys));
                }

                // The busy and edit-mode check is made before the range is resolved or sorted.
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                Range target = GetRangeFromReferenceAddress(range);
                Worksheet targetWorksheet = target.Worksheet;
                options = options ?? new SortRangeOptions();

                XlYesNoGuess header = options.Header == SortHeader.Yes
                    ? XlYesNoGuess.xlYes
                    : options.Header == SortHeader.No
                        ? XlYesNoGuess.xlNo
                        : XlYesNoGuess.xlGuess;
                // LeftToRight sorts along rows (xlSortRows); any other orientation falls back to
                // sorting by columns.
                XlSortOrientation orientation = options.Orientation == SortOrientation.LeftToRight
                    ? XlSortOrientation.xlSortRows
                    : XlSortOrientation.xlSortColumns;
                XlSortMethod sortMethod = options.SortMethod == SortMethod.Stroke
                    ? XlSortMethod.xlStroke
                    : XlSortMethod.xlPinYin;

                // Key addresses are resolved on the target range's own worksheet, not the active
                // sheet, so a bare address such as "B1" refers to the sheet being sorted.
                Range key1 = ((_Worksheet)targetWorksheet).Range[sortKeys[0].Key];
                XlSortOrder order1 = MapSortOrder(sortKeys[0].Order);
                XlSortDataOption dataOption1 = MapSortDataOption(sortKeys[0].DataOption);

                // Unused secondary and tertiary keys are passed as Type.Missing; their order and
                // data options keep defaults that Excel ignores while the key is missing.
                object key2 = Type.Missing;
                XlSortOrder order2 = XlSortOrder.xlAscending;
                XlSortDataOption dataOption2 = XlSortDataOption.xlSortNormal;
                object key3 = Type.Missing;
                XlSortOrder order3 = XlSortOrder.xlAscending;
                XlSortDataOption dataOption3 = XlSortDataOption.xlSortNormal;

                if (sortKeys.Length >= 2)
                {
                    key2 = ((_Worksheet)targetWorksheet).Range[sortKeys[1].Key];
                    order2 = MapSortOrder(sortKeys[1].Order);
                    dataOption2 = MapSortDataOption(sortKeys[1].DataOption);
                }

                if (sortKeys.Length >= 3)
                {
                    key3 = ((_Worksheet)targetWorksheet).Range[sortKeys[2].Key];
                    order3 = MapSortOrder(sortKeys[2].Order);
                    dataOption3 = MapSortDataOption(sortKeys[2].DataOption);
                }

                // The arguments follow Range.Sort's positional order; the two Type.Missing values
                // fill the Type and OrderCustom slots.
                target.Sort(key1, order1, key2, Type.Missing, order2, key3, order3, header, Type.Missing,
                    options.MatchCase, orientation, sortMethod, dataOption1, dataOption2, dataOption3);

                return new SortRangeResult(true, null);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Error sorting range:", e);
                return new SortRangeResult(false, e.Message);
            }
        }

        private static XlSortOrder MapSortOrder(SortOrder order)
        {
            return order == SortOrder.Descending ? XlSortOrder.xlDescending : XlSortOrder.xlAscending;
        }

        /// <summary>
        /// A null data option maps to xlSortNormal, the same as any value other than TextAsNumbers.
        /// </summary>
        private static XlSortDataOption MapSortDataOption(SortDataOption? dataOption)
        {
            return dataOption == SortDataOption.TextAsNumbers
                ? XlSortDataOption.xlSortTextAsNumbers
                : XlSortDataOption.xlSortNormal;
        }

        /// <summary>
        /// Selects the specified range in the active Excel instance.
        /// </summary>
        /// <param name="address">The range reference address to select.</param>
        public void SelectRange(RangeReferenceAddress address)
        {
            // The range is resolved outside the try, so an address that cannot be resolved
            // propagates its own exception without the "Unable to select range" wrapper.
            OiRemoteExcelApplication oiRemote = new OiRemoteExcelApplication(_excelInteropApp);
            Range range = GetRangeFromReferenceAddress(address);

            try
            {
                oiRemote.SelectRange(range);
            }
            catch (Exception e)
            {
                throw new InvalidOperationException("Unable to select range: " + e.Message, e);
            }
        }

        /// <summary>
        /// Inserts a new range at the specified address. Shifts existing data according to the optional shift and copy origin options.
        /// </summary>
        /// <param name="address">The range reference address where the new range will be inserted.</param>
        /// <param name="shift">Optional. Shift existing cells: ShiftRight, ShiftDown, EntireRow, EntireColumn, or omit for default.</param>
        /// <param name="copyOrigin">Optional. Formatting to copy: LeftOrAbove or RightOrBelow. Only applicable when shift is not EntireRow or EntireColumn.</param>
        /// <returns>Result indicating success or failure.</returns>
        public InsertRangeResult InsertRange(RangeReferenceAddress address, InsertRangeShiftOption? shift = null, InsertRangeCopyOriginOption? copyOrigin = null)
        {
            try
            {
                Range range = GetRangeFromReferenceAddress(address);
                ExcelApplication excel = new ExcelApplication(_excelInteropApp);

                // Edit mode is checked before the busy flag, so while both hold, the edit-mode
                // error is reported.
                if (excel.IsInEditMode)
                {
                    throw new ExcelEditModeException("Excel application must not be in edit mode to insert range.");
                }

                if (excel.AppIsBusy)
                {
                    throw new ExcelAppIsBusyException("Excel application is busy and cannot insert a range.");
                }

                // EntireRow and EntireColumn insert whole rows or columns and return at once, so
                // copyOrigin is ignored for them.
                if (shift == InsertRangeShiftOption.EntireRow)
                {
                    range.EntireRow.Insert();
                    return new InsertRangeResult(true, null);
                }

                if (shift == InsertRangeShiftOption.EntireColumn)
                {
                    range.EntireColumn.Insert();
                    return new InsertRangeResult(true, null);
                }

                // Shift stays null when no shift was given, and then Type.Missing is passed so
                // Excel picks the direction itself.
                XlInsertShiftDirection? shiftDirection = null;
                switch (shift)
                {
                    case InsertRangeShiftOption.ShiftDown:
                        shiftDirection = XlInsertShiftDirection.xlShiftDown;
                        break;
                    case InsertRangeShiftOption.ShiftRight:
                        shiftDirection = XlInsertShiftDirection.xlShiftToRight;
                        break;
                }

                XlInsertFormatOrigin? formatOrigin = null;
                if (copyOrigin != null)
                {
                    switch (copyOrigin)
                    {
                        case InsertRangeCopyOriginOption.LeftOrAbove:
                            formatOrigin = XlInsertFormatOrigin.xlFormatFromLeftOrAbove;
                            break;
                        case InsertRangeCopyOriginOption.RightOrBelow:
                            formatOrigin = XlInsertFormatOrigin.xlFormatFromRightOrBelow;
                            break;
                    }
                }

                // The nullable enums are boxed, or replaced with Type.Missing when null, because
                // the interop call takes optional object parameters.
                range.Insert(shiftDirection ?? (object)Type.Missing, formatOrigin ?? (object)Type.Missing);
                return new InsertRangeResult(true, null);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Error inserting range:", e);
                return new InsertRangeResult(false, e.Message);
            }
        }

        /// <summary>
        /// Gets the picture of a range in the worksheet as a base64 encoded png image.
        /// </summary>
        /// <param name="address">Range to get the snapshot of.</param>
        /// <returns>Snapshot of the Excel range.</returns>
        public GetRangeSnapshotResult GetRangeSnapshot(RangeReferenceAddress address)
        {
            // The clipboard's current contents are captured before CopyPicture overwrites them, so
            // the finally block can put them back; when there was nothing, the clipboard is
            // cleared instead of leaving the snapshot bitmap behind.
            IDataObject clipboard = Clipboard.GetDataObject();
            try
            {
                Range range = GetRangeFromReferenceAddress(address);
                // CopyPicture places the range on the clipboard as a bitmap with its on-screen
                // appearance; Clipboard.GetImage then reads that bitmap back.
                range.CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlBitmap);
                Image image = Clipboard.GetImage();
                MemoryStream memory = new MemoryStream();
                image.Save(memory, ImageFormat.Png);

                return GetRangeSnapshotResult.CreateSuccess(Convert.ToBase64String(memory.ToArray()));
            }
            catch (Exception e)
            {
                return GetRangeSnapshotResult.CreateError("Failed to capture range snapshot: " + e.Message);
            }
            finally
            {
                // This runs on success and on failure alike, so the user's clipboard is restored
                // even when the copy or the image save throws.
                if (clipboard != null)
                {
                    Clipboard.SetDataObject(clipboard);
                }
                else
                {
                    Clipboard.Clear();
                }
            }
        }

        /// <summary>
        /// Gets the range data as a CSV string. Comma-separated fields, newline for each row. Null cells become empty strings. No headers; fields containing commas, quotes, or line breaks are quoted.
        /// </summary>
        /// <param name="address">Range reference address to read.</param>
        /// <param name="options">Options including propertyType (text, formula, value) for cell content.</param>
        /// <returns>CSV string with no trailing delimiter on the last field.</returns>
        public string GetRangeAsCsv(RangeReferenceAddress address, GetRangeAsCsvOptions options = null)
        {
            CellPropertyType propertyType = options?.PropertyType ?? CellPropertyType.Text;
            Range range = GetRangeFromReferenceAddress(address);
            int rowCount = range.Rows.Count;
            int columnCount = range.Columns.Count;

            Func<int, int, string> getCellValue;
            // A multi-cell range's Formula or Value2 returns a two-dimensional array in one call,
            // indexed from 1, so cells are read from that array rather than one by one. Text has
            // no such array form, and a single cell returns a scalar rather than an array, so both
            // fall back to per-cell reads.
            if (propertyType != CellPropertyType.Text && (rowCount > 1 || columnCount > 1))
            {
                dynamic data = propertyType == CellPropertyType.Formula ? range.Formula : range.Value2;
                // Empty cells come back as null in the array and become empty fields.
                getCellValue = (row, col) => data[row, col]?.ToString() ?? string.Empty;
            }
            else
            {
                getCellValue = (row, col) =>
                {
                    Range cell = range.Cells[row, col];
                    switch (propertyType)
                    {
                        case CellPropertyType.Formula:
                            return (cell.Formula?.ToString()) ?? string.Empty;
                        case CellPropertyType.Value:
                            return (cell.Value2?.ToString()) ?? string.Empty;
                        default:
                            return (cell.Text?.ToString()) ?? string.Empty;
                    }
                };
            }

            var result = new System.Text.StringBuilder();

            for (int row = 1; row <= rowCount; row++)
            {
                for (int col = 1; col <= columnCount; col++)
                {
                    if (col > 1)
                    {
                        result.Append(',');
                    }

                    result.Append(EscapeCsvField(getCellValue(row, col)));
                }

                // Rows are joined with a bare newline and none follows the last row, so a 2x3
                // range gives "a,b,c\nd,e,f".
                if (row < rowCount)
                {
                    result.Append('\n');
                }
            }

            return result.ToString();
        }

        private static string EscapeCsvField(string value)
        {
            // A field is quoted only when it holds a comma, quote, CR or LF; embedded quotes are
            // doubled, so say "hi", x becomes "say ""hi"", x" wrapped in quotes.
            if (value.Contains(',') || value.Contains('"') || value.Contains('\n') || value.Contains('\r'))
            {
                return "\"" + value.Replace("\"", "\"\"") + "\"";
            }

            return value;
        }

        /// <summary>
        /// Deletes a range at the specified address. Cells below (xlShiftUp), cells to the right (xlShiftToLeft), the entire row, or the entire column can be shifted according to the optional shift.
        /// </summary>
        /// <param name="address">The range reference address to delete.</param>
        /// <param name="shift">Optional. Cells to shift: ShiftLeft, ShiftUp, EntireRow, or EntireColumn. Omit to let Excel decide.</param>
        /// <returns>Result indicating success or failure.</returns>
        public DeleteRangeResult DeleteRange(RangeReferenceAddress address, DeleteRangeShiftOption? shift = null)
        {
            try
            {
                Range range = GetRangeFromReferenceAddress(address);
                ExcelApplication excel = new ExcelApplication(_excelInteropApp);

                if (excel.IsInEditMode)
                {
                    throw new ExcelEditModeException("Excel application must not be in edit mode to delete range.");
                }

                if (excel.AppIsBusy)
                {
                    throw new ExcelAppIsBusyException("Excel application is busy and cannot delete a range.");
                }

                // Whole-row and whole-column deletes return here, before the shift-direction
                // mapping below.
                if (shift == DeleteRangeShiftOption.EntireRow)
                {
                    range.EntireRow.Delete();
                    return new DeleteRangeResult(true, null);
                }

                if (shift == DeleteRangeShiftOption.EntireColumn)
                {
                    range.EntireColumn.Delete();
                    return new DeleteRangeResult(true, null);
                }

                XlDeleteShiftDirection? shiftDirection = null;
                switch (shift)
                {
                    case DeleteRangeShiftOption.ShiftUp:
                        shiftDirection = XlDeleteShiftDirection.xlShiftUp;
                        break;
                    case DeleteRangeShiftOption.ShiftLeft:
                        shiftDirection = XlDeleteShiftDirection.xlShiftToLeft;
                        break;
                }

                // A null direction becomes Type.Missing, which lets Excel choose how the cells
                // shift.
                range.Delete(shiftDirection ?? (object)Type.Missing);
                return new DeleteRangeResult(true, null);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Error deleting range:", e);
                return new DeleteRangeResult(false, e.Message);
            }
        }

        /// <summary>
        /// Searches for a given term within the workbook cells.
        /// Performs pagination by offsetting over search results.
        /// If a worksheet is provided, only that worksheet is searched; otherwise all worksheets of the target workbook are searched.
        /// </summary>
        /// <param name="searchTerm">Term to search for in the workbook cells.</param>
        /// <param name="options">Optional search options including offset, limit, case sensitivity, and entire-cell match mode.</param>
        /// <returns>Matching cell values along with the total count across all pages.</returns>
        public SearchResult Search(string searchTerm, SearchOptions options = null)
        {
            try
            {
                // A null, empty or whitespace-only term is rejected; the catch block turns it into
                // an error result.
                if (string.IsNullOrWhiteSpace(searchTerm))
                {
                    throw new ArgumentNullException(nameof(searchTerm));
                }

                int offset, limit;
                bool matchCase, matchEntireCellContents;
                Workbook workbook;
                List<SearchCellMatch> allMatches;
                int totalCount;

                // The offset is clamped to at least 0 and the limit to 1..10000, with 1000 as the
                // default; an offset of 5000 with limit 1000 returns matches 5001 to 6000.
                offset = options?.Offset ?? 0;
                limit = options?.Limit ?? 1000;
                if (offset < 0)
                {
                    offset = 0;
                }

                if (limit < 1)
                {
                    limit = 1;
                }

                if (limit > 10000)
                {
                    limit = 10000;
                }

                matchCase = options?.MatchCase ?? false;
                matchEntireCellContents = options?.MatchEntireCellContents ?? false;

                workbook = GetTargetWorkbook(options?.WorkbookName);
                allMatches = new List<SearchCellMatch>();

                // A named worksheet limits the search to that sheet; otherwise every worksheet in
                // the workbook is scanned in order.
                IEnumerable<Worksheet> worksheets = options?.Worksheet != null
                    ? new[] { GetTargetWorksheet(workbook, options.Worksheet) }
                    : workbook.Worksheets.Cast<Worksheet>();

                foreach (Worksheet worksheet in worksheets)
                {
                    Range usedRange = worksheet.UsedRange;
                    if (usedRange == null)
                    {
                        continue;
                    }

                    // Every used cell is visited and all matches are collected before paging, so
                    // totalCount covers every page and the scan cost does not depend on offset or
                    // limit.
                    foreach (Range cell in usedRange.Cells)
                    {
                        if (!CellMatchesSearch(cell, searchTerm, matchCase, matchEntireCellContents))
                        {
                            continue;
                        }

                        SearchCellMatch cellMatch = BuildSearchCellMatch(cell, worksheet.Name, searchTerm, matchCase, matchEntireCellContents);
                        allMatches.Add(cellMatch);
                    }
                }

                totalCount = allMatches.Count;
                return new SearchResult(
                    allMatches.Skip(offset).Take(limit).ToArray(),
                    totalCount);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Error searching workbook:", e);
                return new SearchResult("Error searching workbook: " + e.Message);
            }
        }
    }
}
