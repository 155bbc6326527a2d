/*
 * Holds a list of rectangular output areas and treats them as one target for writing formulas into
 * the active Excel worksheet. Geometry calls such as Flip, ShiftPosition, truncation and bounds
 * checks are passed on to each area in list order. Excel-facing calls build a single COM Range by
 * unioning each area's range through App. Before writing, callers can run
 * IsTargetAreaOkayForOutput and the contents and merge checks, which share the cell walk in
 * GenericCellTest. SetContentsToExcel then writes the formulas area by area. Many Excel-facing
 * members log failures and return null or false instead of throwing, so callers must check their
 * results.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Interop.Excel;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using ExcelApplication = BelreVo.Utilities.Office.Excel.ExcelApplication;

namespace BelreVo.TaskPane.Lib.Excel
{
    public partial class ExcelOutputRange : IEnumerable<IExcelOutputArea>, IExcelOutputRange
    {
        #region Properties

        /// <summary>
        /// Stores the list passed to the constructor by reference, so later changes the caller
        /// makes to that list show up here. AddCellBlock appends to it directly.
        /// </summary>
        private List<IExcelOutputArea> Areas { get; set; }
        /// <summary>
        /// When set, this replaces the global Excel application for every App call in this class.
        /// </summary>
        internal SidebarExcelApplication TestApp { get; set; }
        private SidebarExcelApplication App => TestApp ?? Globals.ExcelApplication;

        #endregion Properties

        #region Construction

        /// <summary>
        /// Starts with an empty list, so GenerateRangeObject returns null and Width and Height are
        /// 0 until AddCellBlock is called.
        /// </summary>
        public ExcelOutputRange()
            : this(new List<IExcelOutputArea>())
        {}

        public ExcelOutputRange(IExcelOutputArea block)
            : this(new List<IExcelOutputArea> { block })
        {}

        public ExcelOutputRange(List<IExcelOutputArea> range)
        {
            Areas = range;
        }

        /// <summary>
        /// Null blocks are stored as given, and GenerateRangeObject skips null areas.
        /// </summary>
        public void AddCellBlock(IExcelOutputArea block)
        {
            Areas.Add(block);
        }

        #endregion Construction

        #region Methods

        #region Enumerable

        public IEnumerator<IExcelOutputArea> GetEnumerator()
        {
            return Areas.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion Enumerable

        #region Manipulation

        /// <summary>
        /// Flips each area in place; the list itself and its order stay the same.
        /// </summary>
        public void Flip()
        {
            foreach (var excelOutputArea in Areas)
            {
                excelOutputArea.Flip();
            }
        }

        /// <summary>
        /// Moves every area by the same row and column offset, in place. GetCurrentFormulaRange
        /// uses this to re-anchor the areas around the active cell.
        /// </summary>
        public void ShiftPosition(int rowShift, int columnShift)
        {
            foreach (var excelOutputArea in Areas)
            {
                excelOutputArea.ShiftPosition(rowShift, columnShift);
            }
        }

        #endregion Manipulation

        #region Interaction

        /// <summary>
        /// Unions the COM range of each non-null area, in list order, into one Range that may have
        /// several areas. Returns null when the list is empty, when every area yields null, or when
        /// Excel throws, in which case the exception is logged.
        /// </summary>
        public Range GenerateRangeObject()
        {
            try
            {
                Range returnRange = null;

                foreach (var area in Areas)
                {
                    if (area != null)
                    {
                        var areaRange = area.GenerateRangeObject();
                        if (areaRange != null)
                        {
                            // The first non-null range starts the union, because Union needs two
                            // ranges.
                            returnRange = returnRange == null ? areaRange : App.Union(returnRange, areaRange);
                        }
                    }
                }

                return returnRange;
            }
            catch (Exception e)
            {
                TPLogger.Error("Error generating range object", e);
            }

            return null;
        }

        /// <summary>
        /// Describes the formula under the active cell as a range with one area. For a legacy or
        /// dynamic array it records the array's size and the active cell's offset within it;
        /// otherwise it is a 1x1 area at 0,0. The shift flag moves this instance's areas, not the
        /// area that is returned.
        /// </summary>
        public IExcelOutputRange GetCurrentFormulaRange(bool shift, bool getContents)
        {
            var activecell = App.ActiveCell;
            // A legacy array formula is tried first, and a dynamic (spilled) array only when no
            // legacy array is found.
            var currentFormulaRange = App.Array(activecell);
            if (currentFormulaRange == null)
            {
                currentFormulaRange = App.DynamicArray(activecell);
            }
            
            int row;
            int column;
            int width;
            int height;
            bool isArray;
            string contents = null;

            if (currentFormulaRange != null)
            {
                int offsetRows;
                int offsetColumns;
                App.ActiveCellArrayOffsets(out offsetRows, out offsetColumns, true);
                // The offsets are negated so the area starts at the array's top-left, relative to
                // the active cell, and -1 is treated as no offset. Example: an active cell 2 rows
                // down and 1 column right in the array gives row -2 and column -1.
                row = offsetRows == -1 ? 0 : -offsetRows;
                column = offsetColumns == -1 ? 0 : -offsetColumns;
                width = currentFormulaRange.Columns.Count;
                height = currentFormulaRange.Rows.Count;
                isArray = true;
                if (getContents)
                {
                    // FormulaArray holds the one formula shared by the whole array.
                    contents = currentFormulaRange.FormulaArray as string;
                }
                if (shift)
                {
                    // Re-orient to make the current cell the 0,0 point
                    ShiftPosition(row, column);
                }
            }
            else
            {
                row = column = 0;
                width = 1;
                height = 1;
                isArray = false;
                if (getContents && App.ActiveCell != null)
                {
                    contents = App.ActiveCell.Formula as string;
                }
            }

            // The area constructor takes the column before the row.
            return new ExcelOutputRange(new ExcelOutputArea(column, row, width, height, contents) { IsArray = isArray });
        }

        /// <summary>
        /// Determines whether the range contains any actual formulas
        /// </summary>
        /// <remarks>This method cannot tell the difference between an area containing only a BelreVo code, as opposed to a user-typed code</remarks>
        public bool HasContent
        {
            get
            {
                foreach (var excelOutputArea in Areas)
                {
                    if (excelOutputArea.HasContent)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// Builds the range an undo snapshot must cover and hands it to UndoConnector. When an
        /// area's top-left cell sits in an existing array, the whole array is added, so undo
        /// restores the array in full even if the output only overlaps part of it. With no usable
        /// areas, the range passed on is null.
        /// </summary>
        public IDisposable UndoWrapper(string undoText)
        {
            Range range = null;
            foreach (var excelOutputArea in Areas)
            {
                var outputRange = excelOutputArea.GenerateRangeObject();
                if (outputRange == null)
                {
                    continue;
                }

                Range cell = outputRange.Cells[1, 1];
                if (cell.HasArray)
                {
                    outputRange = App.Union(outputRange, cell.CurrentArray);
                }

                range = range == null ? outputRange : App.Union(range, outputRange);
            }

            return UndoConnector.UndoWrapper(range, undoText);
        }

        /// <summary>
        /// Writes each area's contents, number format and minimum column width to Excel while
        /// screen updating is off. Returns false at the first Excel error, after logging it; areas
        /// written before that error keep their new contents.
        /// </summary>
        public bool SetContentsToExcel()
        {
            try
            {
                using (new ExcelDisableScreenUpdate(App))
                {
                    foreach (var excelOutputArea in Areas)
                    {
                        var cellRange = excelOutputArea.Contents;
                        if (cellRange != null)
                        {
                            var range = excelOutputArea.GenerateRangeObject();
                            // In Excel that knows dynamic arrays, a single formula is written
                            // through Formula2 to the area truncated to size 1. Otherwise a single
                            // formula in an array area goes in as a legacy array formula over the
                            // whole area, and any other content is written through Formula.
                            if (App.IsDynamicArrayAware && cellRange.Length == 1)
                            {
                                var newArea = excelOutputArea.GetTruncatedArea(1);
                                dynamic dynamicRange = newArea.GenerateRangeObject();
                                dynamicRange.Formula2 = CreateVectorForExcelOutput(newArea.Contents, newArea.Height, newArea.Width);
                            }
                            else if (excelOutputArea.IsArray && cellRange.Length == 1)
                            {
                                range.FormulaArray = cellRange[0];
                            }
                            else
                            {
                                range.Formula = CreateVectorForExcelOutput(cellRange, excelOutputArea.Height, excelOutputArea.Width);
                            }

                            if (!string.IsNullOrEmpty(excelOutputArea.NumberFormat))
                            {
                                range.NumberFormat = excelOutputArea.NumberFormat;
                            }

                            // Columns are only widened, never narrowed: a column already wider
                            // than StandardWidth keeps its width.
                            if (excelOutputArea.SetStandardWidth)
                            {
                                foreach (Range column in range.Columns)
                                {
                                    if ((double) column.ColumnWidth < excelOutputArea.StandardWidth)
                                    {
                                        column.ColumnWidth = excelOutputArea.StandardWidth;
                                    }
                                }
                            }

                            // Marks the written cells for recalculation at Excel's next
                            // calculation.
                            range.Dirty();
                        }
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                TPLogger.Warn("Could not set range contents", e);
                return false;
            }
        }

        /// <summary>
        /// Example: three values with height 3 and width 1 become a 3x1 array with one value per
        /// row. For any wider area the list is returned unchanged and is read as a single row.
        /// </summary>
        private static object CreateVectorForExcelOutput(IList<object> values, int height, int width)
        {
            //If the width is 1, a vertical column is required, else a horizontal vector can be passed directly
            if (width == 1)
            {
                var array = new object[height, 1];
                for (var i = 0; i < values.Count; i++)
                {
                    array[i, 0] = values[i];
                }
                return array;
            }
            return values;
        }

        public void SelectRangeAndActiveCell()
        {
            try
            {
                var excelApplication = App.GetApp();
                var range = GenerateRangeObject();
                range = App.Union(excelApplication.ActiveCell, range);
                range.Select();
            }
            catch (Exception e)
            {
                TPLogger.Error("Failed to select range and active cell", e);
            }
        }

        #endregion Interaction

        #region Checking

        /// <summary>
        /// Returns true as soon as any area reports being out of bounds, so an empty range is never
        /// out of bounds.
        /// </summary>
        public bool OutOfBounds()
        {
            foreach (var excelOutputArea in Areas)
            {
                if (excelOutputArea.OutOfBounds())
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Clear means no cell outside the ignored range has a formula or value. Because
        /// GenericCellTest turns Excel errors into false, an error makes the area count as clear.
        /// </summary>
        public bool IsTargetAreaClear(IExcelOutputRange ignoreRange)
        {
            return !HasCellContents(ignoreRange);
        }

        public bool IsTargetAreaOkayForOutput(IExcelOutputRange ignoreRange, out string failureMessage)
        {
            // The tests run in list order, and FirstOrDefault stops at the first one that fails,
            // so only that message is reported and the later tests do not run. Reordering the list
            // changes which message the user sees when several checks would fail.
            var failedTest = new List<TestAndResult>
                {
                    new TestAndResult(() => HasMergedCells(ignoreRange), "BelreVo could not output the selected formula, because the output range contains merged cells.  Please try a different output range."),
                    new TestAndResult(OutOfBounds, "The selected formula will not fit on this worksheet. Please try a different output range."),
                    new TestAndResult(ContainsCircularReference, "Circular reference detected.  Please try a different output range."),
                    new TestAndResult(HasInvalidArrayFormula, "The BelreVo code cannot be created, possibly because it is too long. Try shortening the workbook or worksheet name if you are cell referencing, or consider hard coding some inputs to save characters.")
                }.FirstOrDefault(test => test.Failed());

            if (failedTest == null)
            {
                failureMessage = "";
                return true;
            }

            failureMessage = failedTest.FailureMessage;
            return false;
        }

        /// <summary>
        /// Tokenizes each string in the contents that starts with "=" and returns true when any
        /// range token points inside this output range, meaning the formula would read its own
        /// output cells. Non-string contents are skipped, and an Excel or parse error is logged and
        /// reported as no circular reference.
        /// </summary>
        public bool ContainsCircularReference()
        {
            try
            {
                // Built once and reused for every token comparison.
                var range = GenerateRangeObject();
                foreach (var task in Areas)
                {
                    if (task.Contents != null)
                    {
                        foreach (var formula in task.Contents)
                        {
                            if (formula is string)
                            {
                                var formulaString = (string) formula;
                                if (!string.IsNullOrEmpty(formulaString) && formulaString.StartsWith("="))
                                {
                                    foreach (var token in new ExcelFormula(formulaString))
                                    {
                                        if (token.Subtype == ExcelFormulaTokenSubtype.Range)
                                        {
                                            var cell = token.Value;
                                            if (App.IsRangeInside(range, App.GetRange(cell)))
                                            {
                                                return true;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Warn("Could not detect circular reference", e);
            }

            return false;
        }

        /// <summary>
        /// Returns false, so this check never stops output in IsTargetAreaOkayForOutput.
        /// </summary>
        public bool HasInvalidArrayFormula()
        {
            try
            {
                return false;
            }
            catch (Exception e)
            {
                TPLogger.Error("Error checking formula length", e);
                return true;
            }
        }

        /// <summary>
        /// Shared walk for the cell checks. It visits every cell of each Excel area of the output
        /// range, skips cells that lie inside rangeToIgnore, and returns true at the first cell the
        /// test accepts. It returns false for an empty range, a missing cell or any logged
        /// exception, so an error counts as passing the check it serves.
        /// </summary>
        private bool GenericCellTest(IExcelOutputRange rangeToIgnore, Func<Range, Range, bool> test)
        {
            try
            {
                var range = GenerateRangeObject();
                if (range == null || range.Areas == null)
                {
                    return false;
                }

                Range untestableRange = null;
                if (rangeToIgnore != null)
                {
                    // Generated once, outside the cell loops.
                    untestableRange = rangeToIgnore.GenerateRangeObject();
                }

                foreach (Range localRange in range.Areas)
                {
                    var rows = localRange.Rows.Count;
                    var columns = localRange.Columns.Count;
                    //Find the location of our output:

                    Range firstCell = localRange[1, 1];
                    if (firstCell == null)
                    {
                        return false;
                    }

                    for (var rowPosition = 0; rowPosition < rows; rowPosition ++)
                    {
                        for (var columnPosition = 0; columnPosition < columns; columnPosition ++)
                        {
                            // Cells are reached by offset from the area's top-left cell. Example:
                            // a 2x3 area visits offsets (0,0) through (1,2), which is six cells.
                            Range targetCell = firstCell.Offset[rowPosition, columnPosition] as Range;

                            if (targetCell == null)
                            {
                                return false;
                            }

                            if (rangeToIgnore != null && App.IsRangeInside(untestableRange, targetCell))
                            {
                                continue;
                            }

                            if (test(localRange, targetCell))
                            {
                                return true;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }

            return false;
        }

        #endregion Checking

        #region Utilities

        /// <summary>
        /// Clears the target output area of any contents they may have
        /// </summary>
        public void ClearTargetArea()
        {
            // Clears each cell separately through ClearRangeOrCellContents. An error is logged and
            // stops the clearing, so cells not yet reached keep their contents.
            try
            {
                var range = GenerateRangeObject();
                if (range == null || range.Areas == null)
                {
                    return;
                }

                foreach (Range localRange in range.Areas)
                {
                    //Find the location of our output:
                    Range firstCell = localRange[1, 1];
                    // A missing first cell ends the whole method, not just this area.
                    if (firstCell == null)
                    {
                        return;
                    }

                    foreach (Range targetCell in localRange.Cells)
                    {
                        App.ClearRangeOrCellContents(targetCell);
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        #endregion Utilities      

        #region Math

        /// <summary>
        /// Check to see if there are any strings set from the workbook into the target area of a range
        /// </summary>
        /// <param name="rangeToIgnore">A range which will be ignored if found in the target area</param>
        public bool HasCellContents(IExcelOutputRange rangeToIgnore)
        {
            return GenericCellTest(rangeToIgnore, (area, targetCell) =>
                                                  {
                                                      try
                                                      {
                                                          // Formula is cast to string. A failure here is
                                                          // logged and rethrown, then logged again by
                                                          // GenericCellTest and read as no contents.
                                                          var value = (string)targetCell.Formula;
                                                          return !string.IsNullOrEmpty(value);
                                                      }
                                                      catch (Exception e)
                                                      {
                                                          TPLogger.Error(e);
                                                          throw;
                                                      }
                                                  });
        }

        public bool HasMergedCells(IExcelOutputRange rangeToIgnore)
        {
            return GenericCellTest(rangeToIgnore, (area, targetCell) =>
                                                  {
                                                      try
                                                      {
                                                          //This always says merged with a single cell and there's no surefire 
                                                          //way to tell ahead of time
                                                          var rows = area.Rows.Count;
                                                          // Example: a 1x1 area returns false even when its
                                                          // cell reads as merged, while a 2x1 area returns
                                                          // true if any cell outside the ignored range is
                                                          // merged.
                                                          return !(area.Columns.Count == 1 && rows == 1) && targetCell.MergeCells;
                                                      }
                                                      catch (Exception e)
                                                      {
                                                          TPLogger.Error(e);
                                                          throw;
                                                      }
                                                  });
        }

        /// <summary>
        /// Returns this same instance when every area fits. Otherwise it returns a new range in
        /// which every area, including ones that already fit, is replaced by its in-bounds version.
        /// </summary>
        public IExcelOutputRange GetSmallestRangeInBounds()
        {
            if (!OutOfBounds())
            {
                return this;
            }

            IExcelOutputRange returnRange = new ExcelOutputRange();

            foreach (var excelOutputArea in Areas)
            {
                returnRange.AddCellBlock(excelOutputArea.GetSmallestAreaInBounds());
            }

            return returnRange;
        }

        /// <summary>
        /// Always returns a new range with one truncated area per area, in the same order.
        /// </summary>
        public IExcelOutputRange GetTruncatedRange(int maxSize)
        {
            IExcelOutputRange returnRange = new ExcelOutputRange();

            foreach (var area in Areas)
            {
                returnRange.AddCellBlock(area.GetTruncatedArea(maxSize));
            }
     
            return returnRange;
        }

        #endregion Math

        #endregion Methods

        #region Properties

        /// <summary>
        /// This is the extent from column 0 to the right edge of the furthest area, not the sum of
        /// the widths. Example: one area at column 2 with width 3 and another at column 0 with
        /// width 4 give 5. An empty range gives 0.
        /// </summary>
        public int Width
        {
            get
            {
                var maxWidth = 0;

                foreach (var excelOutputArea in Areas)
                {
                    if (excelOutputArea.Column + excelOutputArea.Width > maxWidth)
                    {
                        maxWidth = excelOutputArea.Column + excelOutputArea.Width;
                    }
                }

                return maxWidth;
            }
        }

        /// <summary>
        /// Follows the same rule as Width, but for rows: the largest Row + Height, or 0 when the
        /// range is empty.
        /// </summary>
        public int Height
        {
            get
            {
                var maxHeight = 0;

                foreach (var excelOutputArea in Areas)
                {
                    if (excelOutputArea.Row + excelOutputArea.Height > maxHeight)
                    {
                        maxHeight = excelOutputArea.Row + excelOutputArea.Height;
                    }
                }

                return maxHeight;
            }
        }

        /// <summary>
        /// Returns the full address of each cell of the first area only; other areas are ignored.
        /// An empty Areas list makes the Areas[0] lookup throw.
        /// </summary>
        public List<string> GetTargetAddresses()
        {
            var addresses = new List<string>();
            var farea = Areas[0];


            // Called before any COM range is created for the addresses.
            OfficeApplication.ConfirmMainThread();
            foreach (Range range in farea.GenerateRangeObject())
            {
                addresses.Add(range.SafeGetFullAddress(false, false));
            }

            return addresses;
        }

        public bool ContainsArrayArea()
        {
            return Areas.Any(e => e.IsArray);
        }

        #endregion Properties

        #region Helper Classes

        /// <summary>
        /// Pairs a deferred check with the message shown when that check fails. The check only runs
        /// when Failed is called, which lets FirstOrDefault skip the later checks.
        /// </summary>
        private class TestAndResult
        {
            private readonly Func<bool> _test;
            public string FailureMessage { get; private set; }

            public TestAndResult(Func<bool> test, string failureMessage)
            {
                _test = test;
                FailureMessage = failureMessage;
            }

            public bool Failed()
            {
                return _test.Invoke();
            }
        }

        #endregion Helper Classes
    }
}
