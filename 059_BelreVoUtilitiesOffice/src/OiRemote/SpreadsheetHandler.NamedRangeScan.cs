using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;

using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

using XL = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Implementation of <see cref="ISpreadsheetHandler"/>
    /// </summary>
    public partial class SpreadsheetHandler: ISpreadsheetHandler
    {
        /// <summary>
        /// Gets the list of formulas in the worksheet
        /// </summary>
        /// <param name="worksheet">The worksheet</param>
        /// <returns>List of formulas in the worksheet</returns>
        private static List<string> GetWorksheetFormulas(XL.Worksheet worksheet)
        {
            var formulas = new List<string>();

            XL.Range cellCollection = null;
            try
            {
                // SpecialCells throws a COMException when the used range has no formula cells, so
                // that case returns an empty list rather than failing.
                cellCollection = worksheet.UsedRange.SpecialCells(XL.XlCellType.xlCellTypeFormulas);
            }
            catch (COMException) {
                return formulas;
            }

            if (cellCollection == null)
                return formulas;

            XL.Areas areas = cellCollection.Areas;
            int areaCount = areas.Count;
            // The Areas collection is 1-based, so the loop runs from 1 up to Count inclusive.
            for (int i = 1; i <= areaCount; i++)
            {
                XL.Range area = areas.Item(i);
                int rowCount = area.Rows.Count;
                int colCount = area.Columns.Count;
                int firstRow = area.Row;
                int firstCol = area.Column;

                // Rows per batch are sized so each batch holds at most about 50000 cells, so
                // reading Formula never pulls a huge array across COM at once. With 40 columns
                // that is 1250 rows per batch; with over 50000 columns it drops to one row.
                int maxCells = Math.Max(1, 50000 / Math.Max(1, colCount));
                for (int offset = 0; offset < rowCount; offset += maxCells)
                {
                    // The last batch takes only the rows left over. For 3000 rows at 1250 per
                    // batch the batches are 1250, 1250 and 500.
                    int batchRows = Math.Min(maxCells, rowCount - offset);
                    XL.Range batchRange = worksheet.Range[worksheet.Cells[firstRow + offset, firstCol],
                          worksheet.Cells[firstRow + offset + batchRows - 1, firstCol + colCount - 1]];
                    // The Formula of a multi-cell batch comes back as a 2D array and that of a
                    // single cell as a plain string, and AppendFormulas handles both.
                    AppendFormulas(batchRange.Formula, formulas);
                }
            }

            return formulas;
        }

        /// <summary>
        /// Appends formula(s) to formulas. Formulas could either be a single string (when RawValue was a single cell)
        /// or an Enumerable list of string (when RawValue) was a range)
        /// </summary>
        /// <param name="rawFormula">Formula</param>
        /// <param name="formulas">Formulas</param>
        private static void AppendFormulas(object rawFormula, List<string> formulas) {
            if (rawFormula is object[,] rawMatrix) {
                // The bounds are read from the array itself because arrays coming from Excel are
                // usually 1-based, so a 0-based loop would go wrong.
                int rStart = rawMatrix.GetLowerBound(0), rEnd = rawMatrix.GetUpperBound(0);
                int cStart = rawMatrix.GetLowerBound(1), cEnd = rawMatrix.GetUpperBound(1);

                for (int r = rStart; r <= rEnd; r++) {
                    for (int c = cStart; c <= cEnd; c++) {
                        // Empty strings and non-string entries are skipped, so only cells that
                        // actually hold a formula are added.
                        if (rawMatrix[r, c] is string cellFormula 
                            && cellFormula.Length > 0) { 
                           formulas.Add(cellFormula); 
                        }
                    }
                }
            }
            else if (rawFormula is string singleFormula && singleFormula.Length > 0) { 
                formulas.Add(singleFormula); 
            }
        }

        /// <summary>
        /// Parses formulaText and updates the Referenced flag of matching named-range candidates in lookup.
        /// </summary>
        private static void MarkFromFormula(
            string formulaText,
            Dictionary<string, List<NamedRangeCandidate>> lookup,
            Dictionary<string, int> sheetIndexMap,
            int currentSheetIndex) {
            ExcelFormula parsed;
            try {
                // The parser needs a leading "=", so one is added when the text has none.
                parsed = new ExcelFormula(formulaText.StartsWith("=") ? formulaText : "=" + formulaText);
            }
            catch {
                // Formulas the parser cannot handle are skipped, so one bad formula never stops
                // the marking of the rest.
                return;
            }

            foreach (ExcelFormulaToken token in parsed) {
                // Only range operands can name a defined name, so functions, literals and
                // operators are passed over.
                if (token.Type != ExcelFormulaTokenType.Operand
                    || token.Subtype != ExcelFormulaTokenSubtype.Range) continue;

                var parsedRef = new RangeReferenceAddress(token.Value);

                // Matching uses the lookup's own key comparer on the bare address, and each entry
                // can hold several candidates with different scopes.
                if (!lookup.TryGetValue(parsedRef.Address, out var group)) continue;

                if (!string.IsNullOrEmpty(parsedRef.WorkbookName)) {
                    // External workbook reference: applies to all bindings with this address.
                    MarkScope(group, scope: -1);
                }
                else if (string.IsNullOrEmpty(parsedRef.WorksheetName)) {
                    // Bare reference: try sheet-local first, fall back to workbook scope.
                    if (!MarkScope(group, currentSheetIndex))
                        MarkScope(group, scope: -1);
                }
                else if (sheetIndexMap.TryGetValue(parsedRef.WorksheetName, out var targetSheetIndex)) {
                    // Sheet-qualified reference: mark the matching sheet-local candidate.
                    MarkScope(group, targetSheetIndex);
                }
                else {
                    // Workbook-qualified reference, as chart series write "Book1.xlsx!Name".
                    MarkScope(group, scope: -1);
                }
            }
        }

        /// <summary>
        /// Marks all candidates whose Scope equals scope as Referenced.
        /// Returns true if at least one candidate was found.
        /// </summary>
        private static bool MarkScope(List<NamedRangeCandidate> group, int scope) {
            bool found = false;
            foreach (var candidate in group) {
                // A scope of -1 stands for workbook scope, and any other value is a sheet index.
                if (candidate.Scope == scope) {
                    candidate.Referenced = true;
                    found = true;
                }
            }
            return found;
        }

        /// <summary>
        /// Returns true if formulaText contains any of the given names (case-insensitive substring).
        /// </summary>
        private static bool ContainsAnyName(string formulaText, IEnumerable<string> names) {
            foreach (string name in names) {
                // This is a plain substring test, so a name that sits inside a longer name or
                // inside a string literal also counts as a match.
                if (formulaText.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Builds the prefix list: default reserved prefixes plus any supplied additions.
        /// </summary>
        private static List<string> GetReservedPrefixes(string[] additionalPrefixes) {
            // The defaults are copied into a new list, so additions never change
            // DefaultReservedNamePrefixes.
            var prefixes = new List<string>(DefaultReservedNamePrefixes);
            if (additionalPrefixes != null) {
                foreach (string p in additionalPrefixes) {
                    // Null or empty additions are dropped, because an empty prefix would match
                    // every name in HasReservedPrefix.
                    if (!string.IsNullOrEmpty(p))
                        prefixes.Add(p);
                }
            }
            return prefixes;
        }

        /// <summary>
        /// Checks whether a defined name starts with any of the given prefixes.
        /// </summary>
        private static bool HasReservedPrefix(XL.Name name, List<string> reservedPrefixes) {
            if (reservedPrefixes.Count == 0) return false;

            // Only the part after the scope qualifier is checked, so sheet-scoped names are judged
            // by their own names.
            string localName = GetLocalName(name.Name);
            foreach (string prefix in reservedPrefixes) {
                if (localName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Checks whether a defined name is Print_Area or Print_Titles.
        /// </summary>
        private static bool IsPrintAreaName(XL.Name name) {
            string localName = GetLocalName(name.Name);
            return localName.Equals("Print_Area", StringComparison.OrdinalIgnoreCase)
                || localName.Equals("Print_Titles", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns the local name from a (possibly scope-qualified) name string,
        /// stripping any "SheetName!" or "[wbName.xlsx]SheetName!" prefix.
        /// </summary>
        private static string GetLocalName(string fullName) {
            fullName = fullName ?? string.Empty;
            // The last '!' is used, so a qualifier that itself holds '!' is still fully removed; a
            // null input gives an empty string.
            int bangIdx = fullName.LastIndexOf('!');
            return bangIdx >= 0 ? fullName.Substring(bangIdx + 1) : fullName;
        }

        public void InsertContentsToRange(IEnumerable<FormulaCell> data, InsertToRangeOptions options)
        {
            var excelWrapper = new ExcelApplication(_excelInteropApp);
            IntPtr hwnd;
            OfficeWindow.GetActiveOfficeWindow(_coiDirector, out hwnd);
            // A refresh is refused while a cell is being edited; placement without a refresh still
            // goes ahead.
            if (options.Refresh && excelWrapper.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode to perform harmonized refresh.");
            }

            UndoInfo undoInfo = null;
            // Undo is tracked only when the caller passes undo options; otherwise null is passed
            // on.
            if (options.UndoInfo != null)
            {
                undoInfo = new UndoInfo()
                {
                    UndoEntryText = options.UndoInfo.UndoEntryText,
                    UseUndoConnector = options.UndoInfo.TrackUndo
                };
            }
            DataPlacementHelper.InsertWithPrompt(new OutputData()
            {
                Refresh = options.Refresh,
                DestinationCell = options.DestinationCell,
                SelectRange = options.SelectRange,
                DisplayAlerts = options.DisplayAlerts,
                Output = data.Select(cell => {
                     return new OutputFormula()
                    {
                        Row = cell.Row,
                        Col = cell.Col,
                        Formula = cell.Formula,
                        NumberFormat = cell.NumberFormat
                    };
                }).ToList()
            }, excelWrapper, this._coiDirector, hwnd, true, undoInfo);
        }
    }
}
