/*
 * Builds or looks up a PowerPoint table shape from a ShapeModification's table data, runs the
 * table data's own operations, then sizes rows and columns. On create it adds a table with the
 * given row and column counts at the required position and size, registers it under shapeId and
 * fills cell text from the Rows grid. On modify or duplicate it fetches the existing shape, and on
 * delete it removes the shape and returns at once. It then sets the text and font flags on the
 * shared ParseContext, which TopLevelCatchAll reads to skip writing whole-shape text and
 * formatting.
 */
using Microsoft.Office.Interop.PowerPoint;

using System;

using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    /// <summary>
    /// Modifies a table.
    /// </summary>
    class Table : IFinsterShapeOperation
    {
        public string OperationName { get { return GetType().Name; } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            // Only a ShapeModification carries the Table data and geometry used below; any other
            // container throws.
            ShapeModification shapeMod = container as ShapeModification;
            if (shapeMod == null)
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }

            TableData tableData = shapeMod.Table;

            // Retrieve the slide
            var slide = powerPointUtils.GetSlide(slideModification);
            Shape shape = null;

            // Retrieve the shape
            switch (action)
            {
                case ActionType.create:
                    // Both counts are needed on create, and a missing one throws before any shape
                    // is added to the slide.
                    int? columns = tableData.ColumnCount;
                    int? rows = tableData.RowCount;
                    if (!columns.HasValue || !rows.HasValue)
                    {
                        throw new ArgumentException("Not enough information to determine row and column counts");
                    }
                    // AddTable takes rows before columns; the four geometry values are required
                    // through Mandatory under the field names shown.
                    shape = slide.Shapes.AddTable(
                    rows.Value, columns.Value,
                    JsonUtilities.Mandatory(shapeMod.Left, "left"),
                    JsonUtilities.Mandatory(shapeMod.Top, "top"),
                    JsonUtilities.Mandatory(shapeMod.Width, "width"),
                    JsonUtilities.Mandatory(shapeMod.Height, "height"));

                    // Registering the new shape lets later lookups by shapeId, including those in
                    // the table sub-operations, find it.
                    powerPointUtils.AddShape(shapeId, shape);

                    if (tableData.Rows != null)
                    {
                        // The loop stops at the smaller of the JSON row count and the declared row
                        // count, so 5 JSON rows with rowCount 3 fill only rows 1 to 3.
                        for (int rowIx = 0; rowIx < tableData.Rows.Length && rowIx < rows.Value; rowIx++)
                        {
                            var currentRow = tableData.Rows[rowIx];
                            if (currentRow != null)
                            {
                                for (int colIx = 0; colIx < currentRow.Length && colIx < columns.Value; colIx++)
                                {
                                    if (currentRow[colIx] != null)
                                    {
                                        // JSON cells are 0-based and PowerPoint cells 1-based, so
                                        // Rows[0][0] goes to Cell(1, 1); a null entry leaves that
                                        // cell's text as it is.
                                        shape.Table.Cell(rowIx + 1, colIx + 1).Shape.TextFrame.TextRange.Text = currentRow[colIx];
                                    }
                                }
                            }
                        }
                    }
                    break;
                // Both actions only fetch the existing shape here; everything after the switch
                // then applies to it.
                case ActionType.duplicate:
                case ActionType.modify:
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    break;
                // Delete returns before the context flags are set and before any sub-operation or
                // sizing runs.
                case ActionType.delete:
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    shape.Delete();
                    return OperationStatus.Success;
            }

            // These flags stop TopLevelCatchAll from setting text and font formatting on the table
            // shape as a whole.
            context.TextConsumed = true;
            context.FontFormatConsumed = true;
            if (tableData.Policies != null)
            {
                bool preserveUnspecifiedFormatting = JsonUtilities.Optional(tableData.Policies.PreserveUnspecifiedFormatting, true);
            }

            // Row heights and column widths are written after this call, so they apply to the
            // table as it stands once these operations have run.
            OperationsMap.PerformOperations(tableData, powerPointUtils, slideModification, shapeId, action, context);

            if (tableData.RowHeights != null)
            {
                for (int rowIx = 0; rowIx < tableData.RowHeights.Length; rowIx++)
                {
                    // Entry i sets row i + 1, so RowHeights [20, 30] gives row 1 a height of 20
                    // and row 2 a height of 30.
                    shape.Table.Rows[rowIx + 1].Height = tableData.RowHeights[rowIx];
                }
            }

            if (tableData.ColumnWidths != null)
            {
                for (int columnIx = 0; columnIx < tableData.ColumnWidths.Length; columnIx++)
                {
                    // Entry i sets column i + 1, in the same way as the row heights above.
                    shape.Table.Columns[columnIx + 1].Width = tableData.ColumnWidths[columnIx];
                }
            }

            return OperationStatus.Success;
        }
    }
}
