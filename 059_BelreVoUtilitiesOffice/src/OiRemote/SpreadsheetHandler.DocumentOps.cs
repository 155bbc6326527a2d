/*
 * Reads, clears and saves workbook-level data and scans sheets for hidden content, all on a
 * SpreadsheetHandler that drives Excel through COM interop. Each public method resolves its
 * workbook by passing the optional options' workbook name to GetTargetWorkbook, and wraps its work
 * in a try/catch that turns any exception into a failed result object rather than throwing.
 * Property reading goes through two helpers that catch errors per entry, so one unreadable
 * property does not lose the rest. Hidden-content scanning merges hidden rows and columns into one
 * Union range per sheet and, when asked, hands per-cell checks to GetFormattingHiddenCells.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using ExcelXlRemoveDocInfoType = Microsoft.Office.Interop.Excel.XlRemoveDocInfoType;
using OfficeCore = Microsoft.Office.Core;
using ExcelInteractive = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    public partial class SpreadsheetHandler
    {
        /// <summary>
        /// When options is null, a null workbook name goes to GetTargetWorkbook, and that method
        /// decides which workbook is used.
        /// </summary>
        public GetDocumentPropertiesResult GetDocumentProperties(GetDocumentPropertiesOptions options = null)
        {
            try
            {
                var targetWorkbook = GetTargetWorkbook(options?.WorkbookName);

                // Built-in and custom properties go through the same helper, so both lists
                // silently omit entries whose values cannot be read.
                var builtInProperties = ReadDocumentProperties(targetWorkbook.BuiltinDocumentProperties);
                var customProperties = ReadDocumentProperties(targetWorkbook.CustomDocumentProperties);

                // Also read content-type properties
                var contentTypeProperties = ReadContentTypeProperties(targetWorkbook);

                // The content-type list may be empty or partial if reading it failed, yet the
                // overall result still reports success.
                return GetDocumentPropertiesResult.Succeeded(builtInProperties, customProperties, contentTypeProperties);
            }
            catch (Exception ex)
            {
                return GetDocumentPropertiesResult.Failed($"Failed to get document properties: {ex.Message}");
            }
        }

        /// <summary>
        /// Enumerates the COM collection with a cast in the foreach; an empty collection yields an
        /// empty list rather than null.
        /// </summary>
        private static List<WorkbookDocumentProperty> ReadDocumentProperties(OfficeCore.DocumentProperties properties)
        {
            var result = new List<WorkbookDocumentProperty>();

            foreach (OfficeCore.DocumentProperty property in properties)
            {
                // The try is per property, so a property whose Value getter throws is dropped
                // while the loop carries on with the next one.
                try
                {
                    result.Add(new WorkbookDocumentProperty(property.Name, property.Value));
                }
                catch (Exception)
                {
                    // Skip properties whose values cannot be read
                }
            }

            return result;
        }

        /// <summary>
        /// The outer try guards the enumeration of ContentTypeProperties itself, which can throw
        /// before or during iteration; entries added before the throw are still returned.
        /// </summary>
        private static List<WorkbookDocumentProperty> ReadContentTypeProperties(ExcelInteractive.Workbook workbook)
        {
            var result = new List<WorkbookDocumentProperty>();

            try
            {
                foreach (OfficeCore.MetaProperty metaProperty in workbook.ContentTypeProperties)
                {
                    try
                    {
                        result.Add(new WorkbookDocumentProperty(metaProperty.Name, metaProperty.Value));
                    }
                    catch (Exception)
                    {
                    }
                }
                return result;
            }
            catch (Exception ex)
            {
                if (workbook.Path.StartsWith("https://", StringComparison.OrdinalIgnoreCase) ||
                    workbook.Path.StartsWith("http://", StringComparison.OrdinalIgnoreCase))
                {
                    OfficeLogger.Warn("Failed to read content type properties from SharePoint-connected workbook.", ex);
                }
                return result;
            }
        }

        public ClearDocumentPropertiesResult ClearDocumentProperties(string[] propertyTypes, ClearDocumentPropertiesOptions options = null)
        {
            try
            {
                // The busy/edit-mode check runs before argument validation, so a busy Excel is
                // reported even when propertyTypes is empty; either error becomes a failed result
                // through the catch.
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                if (propertyTypes == null || propertyTypes.Length == 0)
                {
                    throw new ArgumentException("At least one property type must be provided.", nameof(propertyTypes));
                }

                var targetWorkbook = GetTargetWorkbook(options?.WorkbookName);

                // Separate document types from custom property names
                var documentTypes = new List<ExcelXlRemoveDocInfoType>();
                var propertyNames = new List<string>();

                foreach (var propertyType in propertyTypes)
                {
                    // Only enum names are accepted as document types; numeric values are treated as property names
                    if (!int.TryParse(propertyType, out _) && Enum.TryParse<ExcelXlRemoveDocInfoType>(propertyType, true, out var docType))
                    {
                        documentTypes.Add(docType);
                    }
                    else
                    {
                        // Not a valid document type, so it's a custom property name
                        propertyNames.Add(propertyType);
                    }
                }

                // Remove built-in document information types
                foreach (var docType in documentTypes)
                {
                    // Only the document-type entries are acted on here; the collected names are
                    // not removed by this method but handed back in the result.
                    targetWorkbook.RemoveDocumentInformation(docType);
                }

                // Passes null instead of an empty array when every entry was a document type.
                return ClearDocumentPropertiesResult.Succeeded(propertyNames.Count > 0 ? propertyNames.ToArray() : null);
            }
            catch (Exception ex)
            {
                return ClearDocumentPropertiesResult.Failed($"Failed to clear document properties: {ex.Message}");
            }
        }

        public SaveWorkbookResult SaveWorkbook(SaveWorkbookOptions options = null)
        {
            try
            {
                var targetWorkbook = GetTargetWorkbook(options?.TargetWorkbookName);
                // Save writes to the workbook's current location; FullName is read afterwards to
                // report where it went.
                targetWorkbook.Save();

                return new SaveWorkbookResult(targetWorkbook.FullName);
            }
            catch (Exception ex)
            {
                return new SaveWorkbookResult(false, ex.Message);
            }
        }

        public SaveWorkbookResult SaveWorkbookAs(SaveWorkbookAsOptions options = null)
        {
            try
            {
                var targetWorkbook = GetTargetWorkbook(options?.TargetWorkbookName);
                // A null Filename becomes Type.Missing so the argument counts as omitted, and
                // xlNoChange keeps the current access mode. FullName is read after SaveAs, so it
                // reflects the new file name.
                targetWorkbook.SaveAs(
                    Filename: options?.Filename ?? System.Type.Missing,
                    AccessMode: Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange
                );

                return new SaveWorkbookResult(targetWorkbook.FullName);
            }
            catch (Exception ex)
            {
                return new SaveWorkbookResult(false, ex.Message);
            }
        }

        public GetHiddenContentResult GetHiddenContent(GetHiddenContentOptions options = null)
        {
            try
            {
                var workbook = GetTargetWorkbook(options?.WorkbookName);
                var hiddenRows = new List<HiddenRowsInfo>();
                var hiddenColumns = new List<HiddenColumnsInfo>();
                var formattingHiddenCells = new List<FormattingHiddenCellInfo>();
                System.Collections.IEnumerable sheetsToScan;

                if (options?.SheetName != null)
                {
                    object targetSheet = WorkbookHelper.GetTargetSheet(workbook, options.SheetName);
                    // Chart sheets are rejected up front because the foreach below casts every
                    // item to Worksheet, and a chart would make that cast throw.
                    if (targetSheet is Microsoft.Office.Interop.Excel.Chart)
                    {
                        return GetHiddenContentResult.Failed($"Sheet '{options.SheetName}' is a chart sheet and does not contain rows or columns.");
                    }

                    sheetsToScan = new object[] { targetSheet };
                }
                else
                {
                    // Without a sheet name every worksheet is scanned; chart sheets are not part
                    // of the Worksheets collection.
                    sheetsToScan = workbook.Worksheets;
                }

                foreach (Microsoft.Office.Interop.Excel.Worksheet sheet in sheetsToScan)
                {
                    var usedRange = sheet.UsedRange;
                    if (usedRange == null)
                    {
                        continue;
                    }

                    // Example: a used range starting at row 3 with 5 rows gives end row 3 + 5 - 1
                    // = 7.
                    var usedRangeEndRow = usedRange.Row + usedRange.Rows.Count - 1;
                    var usedRangeEndColumn = usedRange.Column + usedRange.Columns.Count - 1;
                    Microsoft.Office.Interop.Excel.Range hiddenRowsRange = null;

                    // The loop starts at row 1, not at the used range's first row, so hidden rows
                    // above the used data are found too; hidden rows below the used range are not.
                    // Each row costs a COM call.
                    for (int rowIndex = 1; rowIndex <= usedRangeEndRow; rowIndex++)
                    {
                        Microsoft.Office.Interop.Excel.Range currentRow = sheet.Rows[rowIndex];
                        if ((bool)currentRow.Hidden)
                        {
                            // Union joins hidden rows into one multi-area range, so each sheet
                            // yields at most one HiddenRowsInfo covering all its hidden rows.
                            hiddenRowsRange = hiddenRowsRange == null ? currentRow : _excelInteropApp.Union(hiddenRowsRange, currentRow);
                        }
                    }

                    if (hiddenRowsRange != null)
                    {
                        hiddenRows.Add(new HiddenRowsInfo
                        {
                            WorksheetName = sheet.Name,
                            Address = hiddenRowsRange.SafeGetAddress()
                        });
                    }

                    Microsoft.Office.Interop.Excel.Range hiddenColumnsRange = null;
                    // Columns follow the same scheme as rows: from column 1 to the used range's
                    // last column, merged with Union into one entry per sheet.
                    for (int columnIndex = 1; columnIndex <= usedRangeEndColumn; columnIndex++)
                    {
                        Microsoft.Office.Interop.Excel.Range currentColumn = sheet.Columns[columnIndex];
                        if ((bool)currentColumn.Hidden)
                        {
                            hiddenColumnsRange = hiddenColumnsRange == null ? currentColumn : _excelInteropApp.Union(hiddenColumnsRange, currentColumn);
                        }
                    }

                    if (hiddenColumnsRange != null)
                    {
                        hiddenColumns.Add(new HiddenColumnsInfo
                        {
                            WorksheetName = sheet.Name,
                            Address = hiddenColumnsRange.SafeGetAddress()
                        });
                    }

                    if (options?.IncludeFormattingHiddenCells == true)
                    {
                        // The per-cell formatting check runs only when
                        // IncludeFormattingHiddenCells is true, as it touches every non-empty
                        // cell.
                        formattingHiddenCells.AddRange(GetFormattingHiddenCells(sheet));
                    }
                }

                // The formatting array is null when the option was off and empty when it was on
                // but nothing matched, so callers can tell the two apart.
                var formattingHiddenCellArray = options?.IncludeFormattingHiddenCells == true ? formattingHiddenCells.ToArray() : null;
                return GetHiddenContentResult.Succeeded(hiddenRows.ToArray(), hiddenColumns.ToArray(), formattingHiddenCellArray);
            }
            catch (Exception ex)
            {
                return GetHiddenContentResult.Failed($"Failed to get hidden content: {ex.Message}");
            }
        }

        /// <summary>
        /// A cell is reported only if GetFormattingHiddenReason gives a reason, its row and column
        /// are both visible, and, when merged, it is the top-left cell of its merge area.
        /// </summary>
        private List<FormattingHiddenCellInfo> GetFormattingHiddenCells(Microsoft.Office.Interop.Excel.Worksheet worksheet)
        {
            var result = new List<FormattingHiddenCellInfo>();
            var nonEmptyCells = GetNonEmptyCells(worksheet);
            // A null from GetNonEmptyCells means there is nothing to scan, and an empty list is
            // returned.
            if (nonEmptyCells == null)
            {
                return result;
            }

            foreach (Microsoft.Office.Interop.Excel.Range cell in nonEmptyCells)
            {
                string formattingReason = GetFormattingHiddenReason(cell);
                if (formattingReason == null)
                {
                    continue;
                }

                // Cells inside hidden rows or columns are skipped because those are already
                // reported through the row and column lists.
                if (cell.EntireRow.Hidden || cell.EntireColumn.Hidden)
                {
                    continue;
                }

                // Only the top-left cell of a merged area is kept, so a merge over B2:C3 is
                // reported once, as B2, and not four times.
                if ((bool)cell.MergeCells)
                {
                    Microsoft.Office.Interop.Excel.Range upperLeftCell = cell.MergeArea.Cells[1, 1];
                    if (upperLeftCell.Row != cell.Row || upperLeftCell.Column != cell.Column)
                    {
                        continue;
                    }
                }

                // Text holds what the cell displays (empty if null) and Value2 holds the raw
                // stored value, so both are available to compare.
                result.Add(new FormattingHiddenCellInfo
                {
                    WorksheetName = worksheet.Name,
                    Address = cell.SafeGetAddress(),
                    Reason = formattingReason,
                    Text = cell.Text?.ToString() ?? string.Empty,
                    Value2 = cell.Value2
                });
            }

            return result;
        }
    }
}
