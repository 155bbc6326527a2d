/*
 * Builds a PowerPointTableFillingTemplate from a PowerPoint table by finding merged cells through
 * shape geometry. Build scans every cell from the top-left. For each merged cell not yet covered,
 * ProcessCell measures how far the merge reaches across columns and down rows. It then marks every
 * covered cell except the top-left anchor as true in the shared _template field. A cell counts as
 * merged when its shape is larger than its column or row, and the span is counted by walking
 * neighbouring cells whose shapes share the same position and size.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;

namespace DMUtilities.Models
{
    /// <summary>
    ///    Represent a builder/structure for specifying placeholders at powerpoint table.
    ///
    ///    || or == - cells were merged
    ///    # - denotes that the cell cannot be used for filling.
    /// </summary>
    public class PowerPointTableFillingTemplateBuilder
    {
        /// <summary>
        /// Build creates this field and ProcessCell and the SetMatrixCells methods fill it, so
        /// those methods must only run after Build has created it. Each Build call replaces it with
        /// a new matrix.
        /// </summary>
        private PowerPointTableFillingTemplate _template;

        /// <summary>
        /// Builds new instance of matrix from specified Power Point Table.
        /// </summary>
        /// <param name="powerPointTable">The Power Point Table.</param>
        public PowerPointTableFillingTemplate Build(Table powerPointTable)
        {
            if (powerPointTable == null)
            {
                throw new ArgumentNullException(nameof(powerPointTable));
            }

            int rowsCount = powerPointTable.Rows.Count;
            int columnsCount = powerPointTable.Columns.Count;

            _template = new PowerPointTableFillingTemplate(rowsCount, columnsCount);

            // Check cells starting from the upper left corner.

            for (int i = 1; i <= rowsCount; i++)
            {
                for (int j = 1; j <= columnsCount; j++)
                {
                    ProcessCell(powerPointTable, i, j);
                }
            }

            return _template;
        }

        public static int GetCountOfMergedCells(Table table, int row, int col, AlignInto alignInto)
        {
            if (row < 1 || row > table.Rows.Count)
            {
                throw new ArgumentOutOfRangeException(nameof(row));
            }
            if (col < 1 || col > table.Columns.Count)
            {
                throw new ArgumentOutOfRangeException(nameof(col));
            }
            
            // An unmerged cell gives 0 rather than 1.
            return IsCellMerged(table, row, col) ? CalculateCountOfMergedCells(table, row, col, alignInto) : 0;
        }

        /// <summary>
        /// Counts the cells a content item could occupy along one line from the start cell,
        /// treating a merged span as one cell. Example with 5 columns, walking a row from column 1
        /// where columns 1 and 2 are merged: i goes 1 to 3, 3 to 4 and 4 to 5, giving 4.
        /// </summary>
        public static int GetCountOfAvailableCells(Table table, int startRow, int startCol, AlignInto alignInto)
        {
            int i, maxIndex;

            // Initialize variables

            if (alignInto == AlignInto.Column)
            {
                i = startRow;
                maxIndex = table.Rows.Count;
            }
            else
            {
                i = startCol;
                maxIndex = table.Columns.Count;
            }

            // Define item count

            int currentItemCount = 1;
            // The count starts at 1 for the start cell, and each step adds one only while the new
            // index still lies inside the table.
            while (i < maxIndex)
            {
                int row, col;
                if (alignInto == AlignInto.Column)
                {
                    row = i;
                    col = startCol;
                }
                else
                {
                    row = startRow;
                    col = i;
                }

                i += IsCellMerged(table, row, col) ? GetCountOfMergedCells(table, row, col, alignInto) : 1;
                if (i <= maxIndex)
                {
                    currentItemCount++;
                }
            }

            return currentItemCount;
        }

        /// <summary>
        /// Moves one step down for Column alignment or one step right otherwise, and reports
        /// whether the new index is still inside the table.
        /// </summary>
        private static bool IncrementCellIndices(Table table, AlignInto alignInto, ref int nextRowCell, ref int nextColCell)
        {
            if (alignInto == AlignInto.Column)
            {
                nextRowCell++;

                return nextRowCell <= table.Rows.Count;
            }

            nextColCell++;

            return nextColCell <= table.Columns.Count;
        }

        // ReSharper disable once CyclomaticComplexity
        private static int CalculateCountOfMergedCells(Table table, int row, int col, AlignInto alignInto)
        {
            // Counts the cells along the chosen direction, starting with the given one, whose
            // shapes match it in position and size. Example: a cell in column 2 merged across
            // columns 2 to 4 of a 5-column table, walked with Row alignment, matches columns 3 and
            // 4, stops at 5 and returns 3.
            int nextRowCell = row;
            int nextColCell = col;

            var currentCell = table.Cell(row, col);
            var maxIndex = alignInto == AlignInto.Column ? table.Rows.Count : table.Columns.Count;

            int countMergedCells = 1;
            bool nextCellExist = true;
            // The walk ends at the first non-matching cell or when it steps past the table edge.
            // Either way nextCellExist turns false and the count so far is returned.
            while (nextCellExist && countMergedCells <= maxIndex)
            {
                nextCellExist = IncrementCellIndices(table, alignInto, ref nextRowCell, ref nextColCell);
                if (nextCellExist)
                {
                    var nextCell = table.Cell(nextRowCell, nextColCell);
                    if (!AreCellsMerged(currentCell, nextCell))
                    {
                        nextCellExist = false;
                    }
                    else
                    {
                        countMergedCells++;
                    }
                }
            }

            if (nextCellExist && IsCellMerged(table, row, col))
            {
                return 1;
            }

            return nextCellExist ? 0 : countMergedCells;
        }

        private void ProcessCell(Table table, int row, int col)
        {
            if (_template[row - 1, col - 1] || !IsCellMerged(table, row, col))
            {
                // already processed or not merged
                return;
            }

            // Row alignment steps across columns and Column alignment steps down rows, so the
            // first count is the horizontal span and the second is the vertical span. Each is 1
            // when the merge does not extend that way, and when both are 1 no cell is marked.
            int countOfMergedRows = GetCountOfMergedCells(table, row, col, AlignInto.Row);
            int countOfMergedCols = GetCountOfMergedCells(table, row, col, AlignInto.Column);

            if (countOfMergedRows > 1 && countOfMergedCols == 1)
            {
                // it is Row aligned PowerPoint Table
                SetMatrixCellsForRow(row, col, countOfMergedRows);
            }
            else if (countOfMergedRows == 1 && countOfMergedCols > 1)
            {
                // it is Column aligned PowerPoint Table
                SetMatrixCellsForColumn(row, col, countOfMergedCols);
            }
            else if (countOfMergedRows > 1 && countOfMergedCols > 1)
            {
                // it is Region aligned PowerPoint Table
                SetMatrixCellsForRegion(row, col, countOfMergedRows, countOfMergedCols);
            }
        }

        /// <summary>
        /// Marks the cells to the right of the anchor in the same row, leaving the anchor false as
        /// the placeholder for the merged area. Example: anchor column 2 with span 3 marks columns
        /// 3 and 4.
        /// </summary>
        private void SetMatrixCellsForRow(int row, int col, int countColumnsOfMergedCells)
        {
            for (int i = col + 1; i <= col + countColumnsOfMergedCells - 1; i++)
            {
                _template[row - 1, i - 1] = true;
            }
        }

        /// <summary>
        /// Marks the cells below the anchor in the same column, again leaving the anchor free.
        /// </summary>
        private void SetMatrixCellsForColumn(int row, int col, int countRowsOfMergedCells)
        {
            for (int i = row + 1; i <= row + countRowsOfMergedCells - 1; i++)
            {
                _template[i - 1, col - 1] = true;
            }
        }

        /// <summary>
        /// Marks a block of countRowsOfMergedCells rows by countColumnsOfMergedCells columns from
        /// the anchor. The first row starts one column to the right so the anchor itself stays
        /// free.
        /// </summary>
        private void SetMatrixCellsForRegion(int row, int column, int countColumnsOfMergedCells, int countRowsOfMergedCells)
        {
            bool isFirstRow = true;
            int col = column + 1;
            for (int i = row; i <= row + countRowsOfMergedCells - 1; i++)
            {
                if (!isFirstRow)
                {
                    col = column;
                }
                for (int j = col; j <= column + countColumnsOfMergedCells - 1; j++)
                {
                    _template[i - 1, j - 1] = true;
                }
                isFirstRow = false;
            }
        }

        /// <summary>
        /// A cell counts as merged when its shape is wider than its column or taller than its row.
        /// </summary>
        public static bool IsCellMerged(Table table, int row, int col)
        {
            return IsCellHorizontallyMerged(table, row, col) ||
                    IsCellVerticallyMerged(table, row, col);
        }

        private static bool IsCellHorizontallyMerged(Table table, int row, int col)
        {
            // The width of the cell > width of the column. This cell is horizontally merged
            var cellShapeWidth = table.Cell(row, col).Shape.Width;
            var columnWidth = table.Columns[col].Width;
            return cellShapeWidth > columnWidth;
        }

        private static bool IsCellVerticallyMerged(Table table, int row, int col)
        {
            // The height of the cell > height of the row. This cell is vertically merged
            var cellShapeHeight = table.Cell(row, col).Shape.Height;
            var rowHeight = table.Rows[row].Height;
            return cellShapeHeight > rowHeight;
        }

        /// <summary>
        /// Treats two cells as one merged area when their shapes agree in left, top, width and
        /// height to within float.Epsilon.
        /// </summary>
        private static bool AreCellsMerged(Cell firstCell, Cell secondCell)
        {
            return
                Math.Abs(firstCell.Shape.Left - secondCell.Shape.Left) <= float.Epsilon &&
                Math.Abs(firstCell.Shape.Top - secondCell.Shape.Top) <= float.Epsilon &&
                Math.Abs(firstCell.Shape.Width - secondCell.Shape.Width) <= float.Epsilon &&
                Math.Abs(firstCell.Shape.Height - secondCell.Shape.Height) <= float.Epsilon;
        }
    }
}
