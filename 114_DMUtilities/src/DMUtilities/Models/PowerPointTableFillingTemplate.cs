/*
 * Tracks which cells of a PowerPoint table can take content: a false entry marks a free cell, and
 * a true entry marks a cell covered by a merge. GetPlaceholders and GetNextPlaceholder turn the
 * zero-based matrix into one-based table positions. MoveShapesIntoCells uses GetNextPlaceholder to
 * walk the free cells in row-major order while it drops sorted group shapes onto them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.PowerPoint;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange;

namespace DMUtilities.Models
{
    public class PowerPointTableFillingTemplate : Matrix<bool>
    {
        public int AvailablePlaceholders
        {
            get
            {
                // Counts the false entries, which are the cells still free for content.
                return this.Count(x => !x);
            }
        }

        public PowerPointTableFillingTemplate(int rows, int columns)
            : base(rows, columns)
        {
        }

        /// <summary>
        /// Moves content to suitable cells (if exists) and sorts them.
        /// </summary>
        // ReSharper disable once TooManyArguments
        public void MoveShapesIntoCells(
            bool rootShapesWereGrouped,
            Table targetTable,
            ShapeRange addedShapeRange,
            ref Position currentPosition,
            SortShapesDelegate sortShapesAction,
            AlignShapeOverShapeDelegate alignShapesAction)
        {
            if (targetTable == null)
            {
                throw new ArgumentNullException(nameof(targetTable));
            }
            if (addedShapeRange == null)
            {
                throw new ArgumentNullException(nameof(addedShapeRange));
            }
            if (sortShapesAction == null)
            {
                throw new ArgumentNullException(nameof(sortShapesAction));
            }
            if (alignShapesAction == null)
            {
                throw new ArgumentNullException(nameof(alignShapesAction));
            }

            // The shape range is a one-based COM collection, and only its group shapes are
            // collected, so anything else in it is never placed.
            var groups = new List<Shape>();
            for (int i = 1; i <= addedShapeRange.Count; i++)
            {
                var item = addedShapeRange[i];
                if (item.Type == MsoShapeType.msoGroup)
                {
                    groups.Add(item);
                }
            }

            var sortedShapes = sortShapesAction(groups);

            // ReSharper disable once UseDeconstruction
            foreach (var shape in sortedShapes)
            {
                var cell = targetTable.Cell(currentPosition.RowIndex, currentPosition.ColumnIndex);

                alignShapesAction(shape, cell.Shape);

                // When the caller reports that the root shapes were not grouped, each placed group
                // is ungrouped after alignment; otherwise it stays a group.
                if (!rootShapesWereGrouped && shape.Type == MsoShapeType.msoGroup)
                {
                    shape.Ungroup();
                }

                // Once no free cell follows, placement wraps to (1,1), which the builder never
                // marks because the top-left cell is always the first anchor it sees. The ref
                // parameter hands the final position back to the caller.
                currentPosition = GetNextPlaceholder(currentPosition) ?? new Position(1, 1);
            }
        }

        /// <summary>
        /// Returns enumerator with all existed placeholders
        /// </summary>
        public IEnumerator<Position> GetPlaceholders()
        {
            // Yields the free cells row by row as one-based positions.
            for (int i = 0; i < Rows; i++)
            {
                for (int j = 0; j < Columns; j++)
                {
                    if (!this[i, j])
                    {
                        yield return new Position(i + 1, j + 1);
                    }
                }
            }
        }

        /// <summary>
        /// Returns next placeholder in matrix for the specified current placeholder. 
        /// </summary>
        public Position? GetNextPlaceholder(Position current)
        {
            int row = current.RowIndex;
            int col = current.ColumnIndex;

            // Converts the position to the zero-based indices the matrix uses before checking
            // them.
            CheckIndices(row - 1, col - 1);

            // Example in a 2 by 3 matrix: from (1,3) the column passes 3, so the walk moves to
            // (2,1) and returns it if that entry is false. From (2,3) it runs past the last row
            // and returns null.
            do
            {
                col++;

                if (col > Columns)
                {
                    col = 1;
                    row++;
                    if (row > Rows)
                    {
                        return null;
                    }
                }
            }
            while (this[row - 1, col - 1]); // Skip cells that cannot be used until a free one is found

            return new Position(row, col);
        }
    }
}
