using Microsoft.Office.Interop.PowerPoint;

using System;

using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations.TableOperations
{
    /// <summary>
    /// Adds, deletes, merges and splits rows &amp; columns within a table
    /// </summary>
    class StructureOps : IFinsterShapeOperation
    {
        public string OperationName { get { return GetType().Name; } }

        /// <summary>
        /// The structure operations run in the order listed. Each one sees the table as the
        /// previous one left it, so later indices refer to the reshaped grid.
        /// </summary>
        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            TableData tableData = container as TableData;
            if (!(container is TableData))
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }
            Shape shape = powerPointUtils.GetShape(slideModification, shapeId);

            foreach (TableStructureOp operation in tableData.StructureOps)
            {
                switch (operation.Op)
                {
                    case TableStructureOp.OpEnum.addRow:
                        AddRow(shape.Table, operation);
                        break;
                    case TableStructureOp.OpEnum.deleteRow:
                        DeleteRow(shape.Table, operation);
                        break;
                    case TableStructureOp.OpEnum.addColumn:
                        AddColumn(shape.Table, operation);
                        break;
                    case TableStructureOp.OpEnum.deleteColumn:
                        DeleteColumn(shape.Table, operation);
                        break;
                    case TableStructureOp.OpEnum.mergeCells:
                        MergeCells(shape.Table, operation);
                        break;
                    case TableStructureOp.OpEnum.splitCells:
                        SplitCells(shape.Table, operation);
                        break;
                    case TableStructureOp.OpEnum.resizeCellSpan:
                        ResizeCellSpan(shape.Table, operation);
                        break;
                }
            }

            return OperationStatus.Success;
        }

        /// <summary>
        /// Add new rows at the specified index, or at the end of the table if the index is out of range.
        /// </summary>
        static void AddRow(Microsoft.Office.Interop.PowerPoint.Table table, TableStructureOp operation)
        {
            // The index in the JSON is 0-based, PowerPoint uses 1-based coordinates
            int rowIndex = JsonUtilities.Mandatory(operation.Index, "index") + 1;

            // rowIndex is not advanced, so count rows are inserted one after another at the same
            // position. Count defaults to 1.
            for (int rowsToAdd = JsonUtilities.Optional(operation.Count, 1); rowsToAdd > 0; rowsToAdd--)
            {
                Row newRow = null;
                // An index outside 1..Rows.Count appends at the end via -1. For example, index 10
                // on a 4-row table appends a row.
                if (rowIndex < 1 || rowIndex > table.Rows.Count)
                {
                    newRow = table.Rows.Add(-1);
                }
                else
                {
                    newRow = table.Rows.Add(rowIndex);
                }

                // Ensure that the new row is the same heigh as the preceeding row
                newRow.Height = table.Rows[Math.Min(Math.Max(rowIndex - 1, 1), table.Rows.Count - 1)].Height;
            }
        }

        /// <summary>
        /// Delete the row at the specified index
        /// </summary>
        static void DeleteRow(Microsoft.Office.Interop.PowerPoint.Table table, TableStructureOp operation)
        {
            // The index in the JSON is 0-based, PowerPoint uses 1-based coordinates
            int rowIndex = JsonUtilities.Mandatory(operation.Index, "index") + 1;

            // The index stays fixed because each delete shifts the following rows up. For example,
            // index 1 with count 2 removes PowerPoint rows 2 and 3.
            for (int rowsToDelete = JsonUtilities.Optional(operation.Count, 1); rowsToDelete > 0; rowsToDelete--)
            {
                table.Rows[rowIndex].Delete();
            }
        }

        /// <summary>
        /// Add new columns at the specified index, or at the end of the table if the index is out of range.
        /// </summary>
        static void AddColumn(Microsoft.Office.Interop.PowerPoint.Table table, TableStructureOp operation)
        {
            // The index in the JSON is 0-based, PowerPoint uses 1-based coordinates
            int colIndex = JsonUtilities.Mandatory(operation.Index, "index") + 1;

            for (int colsToAdd = JsonUtilities.Optional(operation.Count, 1); colsToAdd > 0; colsToAdd--)
            {
                // An index outside 1..Columns.Count appends at the end via -1. New column widths
                // are left as PowerPoint sets them.
                if (colIndex < 1 || colIndex > table.Columns.Count)
                {
                    table.Columns.Add(-1);
                }
                else
                {
                    table.Columns.Add(colIndex);
                }
            }
        }

        /// <summary>
        /// Delete the column at the specified index
        /// </summary>
        static void DeleteColumn(Microsoft.Office.Interop.PowerPoint.Table table, TableStructureOp operation)
        {
            // The index in the JSON is 0-based, PowerPoint uses 1-based coordinates
            int colIndex = JsonUtilities.Mandatory(operation.Index, "index") + 1;

            // The index stays fixed because each delete shifts the following columns left, so
            // consecutive columns are removed.
            for (int colsToDelete = JsonUtilities.Optional(operation.Count, 1); colsToDelete > 0; colsToDelete--)
            {
                table.Columns[colIndex].Delete();
            }
        }

        /// <summary>
        /// Merges a range of cells
        /// </summary>
        static void MergeCells(Microsoft.Office.Interop.PowerPoint.Table table, TableStructureOp operation)
        {
            // The indices in the JSON are 0-based, PowerPoint uses 1-based coordinates
            int rowIndex = JsonUtilities.Mandatory(operation.RowIndex, "rowIndex") + 1;
            int rowCount = JsonUtilities.Mandatory(operation.RowCount, "rowCount");
            int colIndex = JsonUtilities.Mandatory(operation.ColumnIndex, "columnIndex") + 1;
            int colCount = JsonUtilities.Mandatory(operation.ColumnCount, "columnCount");

            var startCell = table.Cell(rowIndex, colIndex);
            // The end cell is offset by the counts less one. For example, rowIndex 0 and rowCount 1
            // give start row 1 and end row 1.
            var endCell = table.Cell(rowIndex + rowCount - 1, colIndex + colCount - 1);

            // We can't choose whether we merge vertically or horizontally, we have to do single cell operations
            startCell.Merge(endCell);
        }

        /// <summary>
        /// Splits a range of cells
        /// </summary>
        static void SplitCells(Microsoft.Office.Interop.PowerPoint.Table table, TableStructureOp operation)
        {
            // The indices in the JSON are 0-based, PowerPoint uses 1-based coordinates
            int rowIndex = JsonUtilities.Mandatory(operation.RowIndex, "rowIndex") + 1;
            int rowCount = JsonUtilities.Mandatory(operation.RowCount, "rowCount");
            int colIndex = JsonUtilities.Mandatory(operation.ColumnIndex, "columnIndex") + 1;
            int colCount = JsonUtilities.Mandatory(operation.ColumnCount, "columnCount");

            var startCell = table.Cell(rowIndex, colIndex);

            // We can't choose whether we split vertically or horizontally, we have to do single cell operations
            startCell.Split(rowCount, colCount);
        }

        /// <summary>
        /// Expands or contracts a cell range
        /// </summary>
        static void ResizeCellSpan(Microsoft.Office.Interop.PowerPoint.Table table, TableStructureOp operation)
        {
            // The indices in the JSON are 0-based, PowerPoint uses 1-based coordinates
            int rowIndex = JsonUtilities.Mandatory(operation.RowIndex, "rowIndex") + 1;
            int rowCount = JsonUtilities.Mandatory(operation.RowCount, "rowCount");
            int colIndex = JsonUtilities.Mandatory(operation.ColumnIndex, "columnIndex") + 1;
            int colCount = JsonUtilities.Mandatory(operation.ColumnCount, "columnCount");

            var startCell = table.Cell(rowIndex, colIndex);

            // We can't resize directly, we have to merge cells instead. First, split to one single cell.
            startCell.Split(1, 1);

            // Then merge the group of cells back to this one
            var endCell = table.Cell(rowIndex + rowCount - 1, colIndex + colCount - 1);

            // We can't choose whether we merge vertically or horizontally, we have to do single cell operations
            startCell.Merge(endCell);
        }
    }
}
