/*
 * Writes text into table cells of an existing table shape, using the TextUpdates list of a
 * TableData container. Any other container type throws ArgumentException, and a shape that cannot
 * be found throws from GetShape.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.Utilities.Office.Finster.Attributes;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.TableOperations.Table
{
    internal class TextUpdates : IFinsterShapeOperation
    {
        public string OperationName => GetType().Name;

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId,
            IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            if (!(container is TableData tableStyle))
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }

            var shape = powerPointUtils.GetShape(slideModification, shapeId);

            foreach (var text in tableStyle.TextUpdates)
            {
                // Request rows and columns are 0-based while Table.Cell is 1-based, so Row 0, Col
                // 2 writes to Cell(1, 3). The whole cell text is replaced.
                shape.Table.Cell(text.Row + 1, text.Col + 1).Shape.TextFrame.TextRange.Text = text.Text;
            }

            return OperationStatus.Success;
        }
    }
}
