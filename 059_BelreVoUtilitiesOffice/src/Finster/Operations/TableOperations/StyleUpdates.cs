/*
 * Applies cell-level formatting to an existing table. Perform walks the TableStyleUpdate list in
 * order; ApplyUpdate picks the cells its target names (whole table, one column, one row, one cell
 * or a rectangle) and UpdateCell writes the update's set properties to each cell. JSON indices are
 * 0-based and are shifted by one for PowerPoint's 1-based cells. The ActionType is passed down
 * only to decide how text runs are written: appended on create, written over existing runs
 * otherwise. A later update in the list overwrites what an earlier one set on the same cell and
 * property.
 */
using Microsoft.Office.Interop.PowerPoint;

using System;

using BelreVo.Utilities.Office.Finster.Converters;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations.TableOperations
{
    class StyleUpdates : IFinsterShapeOperation
    {
        public string OperationName { get { return GetType().Name; } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            // The pattern match both checks the container type and binds tableData for the loop
            // below.
            if (!(container is TableData tableData))
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }
            Shape shape = powerPointUtils.GetShape(slideModification, shapeId);

            // Updates run in list order, so when two touch the same cell and property the later
            // one wins.
            foreach (TableStyleUpdate update in tableData.StyleUpdates)
            {
                ApplyUpdate(shape.Table, update, action);
            }
            return OperationStatus.Success;
        }

        /// <summary>
        /// Update the specified cells with the specified update.
        /// </summary>
        static void ApplyUpdate(Microsoft.Office.Interop.PowerPoint.Table table, TableStyleUpdate update, ActionType action)
        {
            // Note that the indices, though specified in the JSON as 0-based, are used 1-based by PowerPoint.

            switch (update.Target.Type)
            {
                case TableStyleTarget.TypeEnum.all:
                    // Every cell of the current grid is visited, row by row, using the live row
                    // and column counts.
                    for (int rowIx = 1; rowIx <= table.Rows.Count; rowIx++)
                    {
                        for (int colIx = 1; colIx <= table.Columns.Count; colIx++)
                        {
                            UpdateCell(table.Cell(rowIx, colIx), update, action);
                        }
                    }
                    break;
                case TableStyleTarget.TypeEnum.column:
                    // A 0-based column index of 2 becomes PowerPoint column 3, and every row's
                    // cell in that column is updated.
                    int columnIx = JsonUtilities.Mandatory(update.Target.Index, "index") + 1;
                    for (int rowIx = 1; rowIx <= table.Rows.Count; rowIx++)
                    {
                        UpdateCell(table.Cell(rowIx, columnIx), update, action);
                    }
                    break;
                case TableStyleTarget.TypeEnum.row:
                    int rowIndex = JsonUtilities.Mandatory(update.Target.Index, "index") + 1;
                    for (int colIx = 1; colIx <= table.Columns.Count; colIx++)
                    {
                        UpdateCell(table.Cell(rowIndex, colIx), update, action);
                    }
                    break;
                case TableStyleTarget.TypeEnum.cell:
                    // rowIndex is the variable declared in the row case, reused here because a
                    // switch shares one scope across its cases.
                    rowIndex = JsonUtilities.Mandatory(update.Target.Row, "row") + 1;
                    int colIndex = JsonUtilities.Mandatory(update.Target.Col, "col") + 1;
                    UpdateCell(table.Cell(rowIndex, colIndex), update, action);
                    break;
                case TableStyleTarget.TypeEnum.range:
                    int startRow = JsonUtilities.Mandatory(update.Target.StartRow, "startRow") + 1;
                    int startCol = JsonUtilities.Mandatory(update.Target.StartCol, "startCol") + 1;
                    // maxRow and maxCol are exclusive bounds: startRow 0 with rowCount 2 becomes
                    // startRow 1 and maxRow 3, covering rows 1 and 2.
                    int maxRow = startRow + JsonUtilities.Mandatory(update.Target.RowCount, "rowCount");
                    int maxCol = startCol + JsonUtilities.Mandatory(update.Target.ColCount, "colCount");

                    for (rowIndex = startRow; rowIndex < maxRow; rowIndex++)
                    {
                        for (colIndex = startCol; colIndex < maxCol; colIndex++)
                        {
                            UpdateCell(table.Cell(rowIndex, colIndex), update, action);
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Updates an individual cell using the specified updates. Some things you might think I've forgotten but
        /// they're things you can't.
        /// 1) Coordinates - they're in the target descriptor for you to take into account when calling UpdateCell.
        /// 2) Zorder - there's no way to change the zorder of a shape in a table cell.
        /// 3) AutoSize - you can't autosize object in a table (though you can autosize text)
        /// 4) Top/Left - objects can't be moved within a table
        /// 5) TextRunType - Text inside the cell is editable, but you can't move it, or set coordinates for chunks of it.
        /// </summary>
        static void UpdateCell(Cell cell, TableStyleUpdate update, ActionType action)
        {
            // Every update must carry a set block; Mandatory is called with the field name set.
            TableCellProperties set = JsonUtilities.Mandatory(update.Set, "set");

            if (set.IndentLevel != null)
            {
                // Each property below is written only when present, so properties left out of set
                // keep their current values.
                cell.Shape.TextFrame.TextRange.IndentLevel = (int)set.IndentLevel;
            }

            if (set.Fill != null)
            {
                if (set.Fill.Transparency != null)
                {
                    cell.Shape.Fill.Transparency = (float)set.Fill.Transparency;
                }
                if (!string.IsNullOrEmpty(set.Fill.Color))
                {
                    // The fill is made solid before its foreground colour is set.
                    cell.Shape.Fill.Solid();
                    cell.Shape.Fill.ForeColor.RGB = PowerPointUtilities.ParseColor(set.Fill.Color);
                }
            }


            if (set.Font != null)
            {
                // Font settings apply to the whole text range of the cell.
                PowerPointUtilities.ApplyTextFormatting(cell.Shape.TextFrame.TextRange, set.Font);
            }

            if (set.Borders != null)
            {
                // Each side is handled separately, and ApplyBorder ignores a side whose attributes
                // are null.
                ApplyBorder(cell.Borders[PpBorderType.ppBorderTop], set.Borders.Top);
                ApplyBorder(cell.Borders[PpBorderType.ppBorderBottom], set.Borders.Bottom);
                ApplyBorder(cell.Borders[PpBorderType.ppBorderLeft], set.Borders.Left);
                ApplyBorder(cell.Borders[PpBorderType.ppBorderRight], set.Borders.Right);
            }

            if (set.HorizontalAlignment != null)
            {
                // The JSON alignment enum is mapped to PowerPoint's paragraph alignment by the
                // converter class.
                cell.Shape.TextFrame.TextRange.ParagraphFormat.Alignment = ConvertHorizontalAlignment.Convert(set.HorizontalAlignment.Value);
            }

            if (set.VerticalAlignment != null)
            {
                cell.Shape.TextFrame.VerticalAnchor = ConvertVerticalAlignment.Convert(set.VerticalAlignment.Value);
            }

            if (set.Margins != null)
            {
                // Each margin is set on its own, so giving only Top leaves the other three margins
                // unchanged.
                if (set.Margins.Top != null)
                {
                    cell.Shape.TextFrame.MarginTop = (float)set.Margins.Top;
                }
                if (set.Margins.Bottom != null)
                {
                    cell.Shape.TextFrame.MarginBottom = (float)set.Margins.Bottom;
                }
                if (set.Margins.Left != null)
                {
                    cell.Shape.TextFrame.MarginLeft = (float)set.Margins.Left;
                }
                if (set.Margins.Right != null)
                {
                    cell.Shape.TextFrame.MarginRight = (float)set.Margins.Right;
                }
            }

            if (set.TextRuns != null)
            {
                // On create each run is appended with InsertAfter; a null Text becomes an empty
                // string so its font can still be applied to the returned range.
                if (action == ActionType.create)
                {
                    foreach (TextRunType text in set.TextRuns)
                    {
                        TextRange range = cell.Shape.TextFrame.TextRange.InsertAfter(text.Text != null ? text.Text : string.Empty);
                        if (text.Font != null)
                        {
                            PowerPointUtilities.ApplyTextFormatting(range, text.Font);
                        }
                    }
                }
                else
                {
                    // Otherwise the JSON runs are matched by position to the cell's existing runs,
                    // the first JSON run going to run 1.
                    int textRunIx = 1;
                    foreach (TextRunType text in set.TextRuns)
                    {
                        TextRange range = cell.Shape.TextFrame.TextRange.Runs(textRunIx, -1);
                        if (range != null)
                        {
                            // A null Text keeps the run's current text, so only its font is
                            // changed.
                            if (text.Text != null)
                            {
                                range.Text = text.Text;
                            }
                            if (text.Font != null)
                            {
                                PowerPointUtilities.ApplyTextFormatting(range, text.Font);
                            }
                        }
                        textRunIx++;
                    }
                }
            }
        }

        /// <summary>
        /// Utility method for applying border settings to a border collection
        /// </summary>
        static void ApplyBorder(LineFormat border, BorderAttributes attr)
        {
            // A missing border or missing attributes leaves that side untouched.
            if (border == null || attr == null)
            {
                return;
            }

            // Colour and weight are each changed only when given, so an empty colour string keeps
            // the current line colour.
            if (!string.IsNullOrEmpty(attr.Color))
            {
                border.ForeColor.RGB = PowerPointUtilities.ParseColor(attr.Color);
            }

            if (attr.Weight != null)
            {
                border.Weight = (float)attr.Weight;
            }
        }
    }
}
